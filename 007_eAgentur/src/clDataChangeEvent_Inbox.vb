''' <summary>
''' When foreign inbox element creation is enabled, this reacts to after-add-new messages for inbox
''' items and mirrors each item as a foreign inbox item for care agreement holders; delete messages
''' are ignored. It resolves the item's recipient, loads the care agreements valid at the current
''' time, and for each agreement raises the manipulate-foreign-inbox event so handlers can veto
''' creation and supply the subject and published values. An item is created only when creation is
''' allowed and bit 0 of the agreement's 5D804 field is set. The new items target the original item,
''' are addressed to the agreement's BE row, and are saved together in one bulk after the loop.
''' </summary>
Public Class clDataChangeEvent_Inbox
	Inherits clDataChangeEventMgr.clMessage

	Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
		If Not Settings.DBProps.ForeignInboxElementCreation.Value Then Return Nothing
		If IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.Delete) OrElse IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Delete) Then Return Nothing

		If CBool(lType And clDataChangeEventMgr.enChangeEventMessageType.After) AndAlso CBool(lType And clDataChangeEventMgr.enChangeEventMessageType.AddNew) Then
			Dim II As New clInboxItem(DataBlock, oRowNew)
			Dim dt As DateTime
			Dim oBEIdOfPO As clRowIdentifier
			Dim oCareAgreements As List(Of clCareAgreement)
			Dim clBulk As clRowObjectsBulk

			' Only inbox items addressed to recipient tables 10, 20 or 80 and targeting table
			' 7L produce foreign inbox items for care agreement holders.
			If II.Type = clInboxItem.enRecipientItemType.enInbox AndAlso II.RecipientTable.IsAnyOf("10", "20", "80") AndAlso II.TargetTable = "7L" Then
				dt = DateTime.Now

				oBEIdOfPO = clInboxItem.GetInboxRecipient(DataBlock, II.Recipient)
				If oBEIdOfPO Is Nothing Then Return Nothing

				oCareAgreements = clCustomer.GetCareAgreements(DataBlock, oBEIdOfPO, dt)

				If oCareAgreements?.Count > 0 Then
					clBulk = New clRowObjectsBulk

					For Each oCareAgreement As clCareAgreement In oCareAgreements
						Dim oBE As New clRowIdentifier(oCareAgreement.BeNr, xtbl.BE.Table)
						Dim oEventArgs As New mdBaseScripts.clManipulateForeignInboxItemEventArgs(oBE, II)

						DataChangeEventMgr.eAgenturEvent(DataBlock, clDataChangeEventMgr.enAction.enManipulateForeignInboxElementCreation, oEventArgs)

						If oEventArgs.AllowItemCreation Then
							If IsBitSet(oCareAgreement.GetFieldData("5D804").ValueInteger, 0) Then
								Dim NewInboxItem As New clInboxItem(DataBlock)
								NewInboxItem.Target = II.Identifier
								NewInboxItem.Recipient = oBE
								NewInboxItem.Type = clInboxItem.enRecipientItemType.enForeignInbox
								NewInboxItem.Subject = oEventArgs.Subject
								NewInboxItem.Published = oEventArgs.Published
								NewInboxItem.SaveBulk(clBulk)
							End If
						End If
					Next
					clBulk.Save(DataBlock)
				End If
			End If
		End If

		Return Nothing
	End Function
End Class

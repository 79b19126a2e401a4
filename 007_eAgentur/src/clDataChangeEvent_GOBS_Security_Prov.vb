''' <summary>
''' Acts as a data-change message that refuses a save by collecting German error lines and then
''' throwing them together. For table "51" it blocks updates to a fixed set of fields, and deletes,
''' once the stored booking carries a journal date. For table "61" it blocks deletes while "60000"
''' rows of the same owner still point at the key through field "60661" or "60008". The outcome is a
''' single clLocalizedException listing every violation, or Nothing when none is found.
''' </summary>
Public Class clDataChangeEvent_GOBS_Security_Prov : Inherits clDataChangeEventMgr.clMessage
	Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, _
																			oSQL As clSQLQuery, _
																			oDiffRow As clRowData, _
																			oRowNew As clRowData, _
																			oRowOld As clRowData, _
																			strUser As String) As Object
		Dim oTable As mdFieldmap.TableMap.Entry
		' When no new row is passed, the old row supplies the table; with both rows Nothing the
		' next line throws a NullReferenceException.
		If oRowNew Is Nothing Then
			oTable = oRowOld.Table
		Else
			oTable = oRowNew.Table
		End If
		
		Dim sErrors As New System.Text.StringBuilder
		
		Select Case oTable.TableID
			Case "51"
				'Festgeschriebene Buchungen dürfen nicht mehr verändert werden.
				
				If oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_INSERT OrElse _
					 oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE Then
					'INSERT oder UPDATE
					
					'Ein komplettes Buchungs Objekt erzeugen
					Dim zBuch As New clFondsTransaction_new(DataBlock)
					Dim dtJournalUntil = New clAccountingMandator(DataBlock, zBuch.Owner).JournalUntil
					If Not oRowOld Is Nothing Then zBuch.FillObject(oRowOld)
					If Not oRowNew Is Nothing Then zBuch.FillObject(oRowNew)
				End If
				
				If oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE Then
					'Ein komplettes Buchungs Objekt erzeugen
					Dim zBuch As New clFondsTransaction_new(DataBlock)
					' Only the old row is loaded, so the journal date tested is the stored one,
					' not a value the update itself might set or clear.
					If Not oRowOld Is Nothing Then zBuch.FillObject(oRowOld)
					
					'Festgeschriebene Buchung?
					If zBuch.JournalDate.HasValue Then
						'Alle festgeschriebenen Felder
						For Each sFieldID As String In {"60620", "60661", "60003", "60004", "60006", "60664", "60008", "60668",
																						"60800", "60801", "60802", "60807", "60808", "60809", "60810", "60999"}
							
							'Wurde ein festgeschriebenes Feld verändert?
							Dim iVgl As mdFieldmap.FieldMap.Entry = DataBlock.FieldMap(sFieldID)
							' A listed field counts as changed when its map entry is among
							' oDiffRow's fields, and each one adds its own line, so changing two
							' fixed fields yields two error lines.
							If oDiffRow.Fields.Contains(iVgl) Then
								sErrors.AppendLine(_TF("- Das Feld {0} darf in festgeschriebenen Buchungen nicht verändert werden", iVgl.FriendlyName))
							End If
						Next
					End If
				End If
				
				'DELETE
				If oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_DELETE Then
					Dim zBuch As New clFondsTransaction_new(DataBlock)
					If Not oRowOld Is Nothing Then
						zBuch.FillObject(oRowOld)
					End If
					' The delete is refused whenever the old row already had a journal date.
					If zBuch.JournalDate.HasValue Then
						sErrors.AppendLine(_T("- Buchung wurde schon festgeschrieben", Nothing))
					End If
				End If
				
			Case "61"
				
				'Kontenplan
				If oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_DELETE Then
					' GetDom fetches the first "60000" value among rows matching this owner and
					' key, so any non-empty text means a referring booking exists; oRowOld is used
					' unchecked here.
					If Not String.IsNullOrEmpty(mdTypes.MakeText(DataBlock.GetDom("60000", enDOMFunction.DOMFirst, clDataEngine.WhereCollectionFactory(New String()() {New String() {"60999", oRowOld.Owner}, New String() {"60661", oRowOld.Key}}), ""))) Then
						sErrors.AppendLine("- Es sind Buchungen mit diesem Buchungsschluessel vorhanden")
					End If
					If Not String.IsNullOrEmpty(mdTypes.MakeText(DataBlock.GetDom("60000", enDOMFunction.DOMFirst, clDataEngine.WhereCollectionFactory(New String()() {New String() {"60999", oRowOld.Owner}, New String() {"60008", oRowOld.Key}}), ""))) Then
						sErrors.AppendLine("- Es sind Buchungen mit diesem Gegenbuchungsschluessel vorhanden")
					End If
					
				End If
				
		End Select
		
		' The collected lines follow a line break, so each violation appears on its own line under
		' the heading.
		If sErrors.Length > 0 Then
			Throw New clLocalizedException("Speichern fehlgeschlagen:{0}", vbCrLf & sErrors.ToString)
			
		End If
		
		Return Nothing
	End Function
End Class

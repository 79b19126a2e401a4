''' <summary>
''' Blocks changes to one reference field on existing records: when an update would change that
''' field from a non-empty value to a different value, it throws a localized exception. Otherwise
''' Run returns Nothing. Checks run in order: the shared switch, ID-reference updates and
''' synchronization all skip the check. Then, for updates that have an old row, the field must
''' appear in the diff row, its old value must be non-empty, and the old and new values must differ.
''' </summary>
Public Class clDataChangeEvent_DataSanity_AdressID_Field
    Inherits clDataChangeEventMgr.clMessage

    Public Shared PreventAdressIdChange As Boolean = IsDebugFlagTrue("PREVENT_ADDRESSID_CHANGE", True)

    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
        If Not PreventAdressIdChange OrElse (lType And clDataChangeEventMgr.enChangeEventMessageType.ChangeIDReferenceUpdate) <> 0 Then
            Return Nothing
        End If
        If (lType And clDataChangeEventMgr.enChangeEventMessageType.Synchronizing) <> 0 Then
            Return Nothing
        ElseIf oRowOld IsNot Nothing Then
            If IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.Update) Then
                ' The field ID is the table ID plus a fixed suffix, so table "60" gives "606B0".
                Dim fld As String = oRowNew.Table.TableID & "6B0"
                If Not oDiffRow.ContainsField(fld) Then
                    Return Nothing
                End If
                ' An empty old value may be filled in for the first time without error.
                If IsEmpty(oRowOld.FieldData(fld, Nothing).ValueString) Then
                    Return Nothing
                End If
                If oRowOld.FieldData(fld, Nothing).ValueString = oRowNew.FieldData(fld, Nothing).ValueString Then
                    Return Nothing
                End If

                ' Raised to the caller instead of returning, with the table's friendly name filled
                ' into the message.
                Throw New clLocalizedException("Es wurde versucht die Hauptadresse des {0}-Datensatzes zu ändern. Das sollte unter normalen Umständen nicht auftreten." & vbCrLf &
                                               "Bitte unter Angabe, was genau Sie gemacht haben als diese Meldung kam, beim Fabrikam-Support melden. Danke!",
                                               oRowNew.Table.FriendlyName)
            End If
        End If
        Return Nothing
    End Function
End Class

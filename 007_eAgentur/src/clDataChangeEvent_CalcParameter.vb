''' <summary>Checks before calcparameter is saved on the server</summary>
Public Class clDataChangeEvent_CalcParameter : Inherits clDataChangeEventMgr.clMessage

    ''' <summary>Changes, that are allowed even if the calculation is already done (Stand 31.3.2023)</summary>
    Private Shared AllowedChangeFieldsAfterCalcRun As String() =
        New String() {
            "6I69E",            ' Status
            "6I820",            ' Hinweis
            "6I821",            ' FehlerMeldung (GateLog)
            "6I724",            ' Finanzanlagevermögen über Versicherungsunternehmen finanziert
            "6I839",            ' DifferenzAfaAusserordentlich
            "6I661",            ' Rechnungsabschluss Art (Einnahmen- / Ausgabenrechnung, etc)
            "6I361",            ' Rechnunabschluss gemäß §
            "6I836",            ' Körperschaftssteuersatz
            "6I857"             ' Anzahlung Körperschaftssteuer, Abschlusszahlung, Gutschrift
        }

    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
        ' Only acts on changes before they are written; inserts and deletes pass unchecked.
        If (lType And clDataChangeEventMgr.enChangeEventMessageType.Update) > 0 AndAlso (lType And clDataChangeEventMgr.enChangeEventMessageType.Before) > 0 Then

            ' Check if calculation is already in progress
            If (oRowOld.ContainsField("6I66A") AndAlso Not oRowOld.FieldData("6I66A", Nothing).Empty) OrElse oDiffRow.ContainsField("6I66A") Then
                ' Calulation is already launched
                ' Now check if something besides the allowed fields changed from the list below
                Dim oAllowedFields As New List(Of String)(AllowedChangeFieldsAfterCalcRun)

                ' Then Add AllowedChangeFieldsAfterCalcRun from settings
                Dim oAdditonalAllowedChangeFieldsAfterCalcRun = Settings.DBProps.AdditonalAllowedChangeFieldsAfterCalcRun.Value.Split(New Char() {" "c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                For Each strFieldID In oAdditonalAllowedChangeFieldsAfterCalcRun
                    ' IDs unknown to FieldMap are skipped without an error.
                    If FieldMap.ContainsKey(strFieldID) Then


                        ' A third character of 8, 7, 6 or 3 marks a standard field, e.g. "6I820".
                        ' Listing one that is not already built in makes every later change on a
                        ' calculated row fail.
                        If strFieldID.Substring(2, 1).IsAnyOf("8", "7", "6", "3") AndAlso Not AllowedChangeFieldsAfterCalcRun.Contains(strFieldID) Then
                            Dim oPropField = FieldMap.Item(strFieldID)
                            Throw New mimevel.common.Exceptions.MimevelException(
                                _TF("Das Standardfeld ""{0}"" ({1} {2}) ist in der Einstellung AllowedChangeFieldsAfterCalcRun hinterlegt. Dort düfen nur CustomFelder hinterlegt sein.",
                                    oPropField.FriendlyName, oPropField.FieldID, oPropField.RealFieldName))
                        End If
                        oAllowedFields.Add(strFieldID)
                    End If
                Next

                ' Allow "Statusfeld reset" if a calculation is restarted with the automate

                If oRowOld.ContainsField("6I66A") AndAlso oRowOld.FieldData("6I66A", Nothing).Empty OrElse Not oRowOld.ContainsField("6I66A") Then
                    oAllowedFields.Add("6I66A")
                End If

                ' A diff that clears 6I66A skips all checks, so any other field in the same diff
                ' is accepted too.
                If oDiffRow.ContainsField("6I66A") AndAlso oDiffRow.FieldData("6I66A", Nothing).Empty Then
                    ' Skip the rest of the check, if ther is no change in status!
                    Return Nothing
                End If
                ' Check DiffRow for changes
                For Each oField In oDiffRow.Fields
                    ' Special fields are always exempt from the lock.
                    If Not oAllowedFields.Contains(oField.FieldID) AndAlso Not oField.IsSpecialField Then
                        ' A Field has been touched and is not correctly specified, throw an Exception
                        Throw New mimevel.common.Exceptions.MimevelException(
                            _TF("Die Berechnung ({0}) kann nicht verändert werden, da sie schon abgeschlossen ist und Werte berechnet worden sind (Betroffenes Feld: ""{1}"" ({2} {3})).",
                                oRowNew.WebFullID, oField.FriendlyName, oField.FieldID, oField.RealFieldName))
                    End If
                Next
            End If
        End If
        Return Nothing
    End Function

End Class

''' <summary>
''' Transfers manually entered timeseries values into risk-assessment rows of table RU. On insert or
''' update of a row whose "I3809" is 0, it loads the type-0 timeseries items for the row's data key
''' "I3805" and owner. For each item with a link in "I26R7" and a field name in "I2808" that
''' FieldMap knows, it range-checks the value "I3801", then finds or creates the RU row for date
''' "I3802" and that link. It writes the value through clRiskAssessment only when Completed equals
''' ValidUntil and Approved is Nothing. On delete, where only the old row exists, it removes the
''' matching RU rows, asking first where "R8910" is filled.
''' </summary>
Public Class clDataChangeEvent_TimeseriesData
    Inherits clDataChangeEventMgr.clMessage

    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object

        If oRowNew IsNot Nothing Then
            ' A null "I3809" skips the whole insert and update path.
            If GetFieldData(oDiffRow, oRowNew, oRowOld, "I3809").ValueIntegerNullable.HasValue Then
                ' Datenherkunft "manuell" überprüfen
                If GetFieldData(oDiffRow, oRowNew, oRowOld, "I3809").ValueInteger = 0 Then

                    ' Each item returned maps this value onto one risk-assessment field, named by
                    ' the item's "I2808" real name.
                    Dim lstDataI = DataBlock.DataEngine.GetRowDataList("SELECT * FROM AIFM_TI_TimeseriesItem WHERE TI_DataKey = @DataKey AND TI_Owner = @Owner AND TI_Type = 0", {DBLayer.NewParameter("DataKey", GetFieldData(oDiffRow, oRowNew, oRowOld, "I3805").ValueInteger), DBLayer.NewParameter("Owner", oRowNew.Owner)}, True, True)

                    For Each oTI As clRowData In lstDataI

                        ' FieldbyRealName gives Nothing for unknown names; such items, like items
                        ' with an empty "I26R7", are skipped.
                        Dim oFMEntry = FieldMap.FieldbyRealName(oTI.FieldData("I2808").ValueString)
                        If mdTools.IsNotEmpty(oTI.FieldData("I26R7").ValueString) AndAlso oFMEntry IsNot Nothing Then
                            Dim bErr As Boolean = False

                            ' The limits depend on the target field: "R8807" and "R8808" take
                            ' decimals from 0 to 100 inclusive, "R8815" takes integers from 0 to
                            ' 5, and "R8804" takes anything of at least 0. For example, 100 is
                            ' accepted for "R8807" and 100.5 throws. A throw ends the event, but
                            ' RU rows saved for earlier items stay saved.
                            Select Case oFMEntry.FieldID
                                Case "R8807", "R8808"
                                    If GetFieldData(oDiffRow, oRowNew, oRowOld, "I3801").ValueDecimal > 100 OrElse GetFieldData(oDiffRow, oRowNew, oRowOld, "I3801").ValueDecimal < 0 Then
                                        Throw New mimevel.common.Exceptions.MimevelException(_TF("Nur Werte zwischen 0 und 100 sind zulässig für das Feld {0}. Der Wert wird nicht übernommen.", oFMEntry.FriendlyName))
                                    End If

                                Case "R8815"
                                    If GetFieldData(oDiffRow, oRowNew, oRowOld, "I3801").ValueInteger > 5 OrElse GetFieldData(oDiffRow, oRowNew, oRowOld, "I3801").ValueInteger < 0 Then
                                        Throw New mimevel.common.Exceptions.MimevelException(_T("Für das Feld Abweichung sind nur Ganzzahlen zwischen 0 und 5 zulässig. Der Wert wird nicht übernommen."))
                                    End If

                                Case "R8804"
                                    If GetFieldData(oDiffRow, oRowNew, oRowOld, "I3801").ValueDecimal < 0 Then
                                        Throw New mimevel.common.Exceptions.MimevelException(_T("Bei Eintrag von Potentialen können nur Werte größer oder gleich 0 erfasst werden. Der Wert wird nicht übernommen."))
                                    End If

                            End Select

                            If bErr Then
                                oRowNew = oRowOld
                                oRowNew.Save(DataBlock)
                                Return Nothing
                            Else
                                ' Risikowerte einspielen
                                Dim qRU As New clSQLQueryNew(xtbl.RU.Table)
                                ' There is one RU row per date ("R8803") and link ("R86R7").
                                qRU.Where.AddSimplePart("R8803", GetFieldData(oDiffRow, oRowNew, oRowOld, "I3802").ValueDate)
                                qRU.Where.AddSimplePart("R86R7", oTI.FieldData("I26R7").ValueString)
                                Dim oRA As clRowData = qRU.GetFirstRowData(DataBlock)
                                If oRA Is Nothing Then
                                    ' Risikoübersicht anlegen
                                    Dim qDI As New clSQLQueryNew(xtbl.TE.Table)
                                    qDI.From.AddTable(xtbl.TU.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                                    qDI.From.AddTable(xtbl.TI.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                                    ' Joins TE, TU and TI on the item's identifier to find the
                                    ' timeseries name "I0800" for the description; without a match
                                    ' the suffix stays empty.
                                    qDI.Where.AddSimplePart(oTI.Identifier)
                                    Dim oDI = qDI.GetFirstRowData(DataBlock)

                                    Dim strDIText As String = ""
                                    If oDI IsNot Nothing Then
                                        strDIText = $" in Zeitreihe ""{oDI.FieldData("I0800").ValueString}"""
                                    End If
                                    ' The new row is not saved here; only the
                                    ' clRiskAssessment.Save further down writes it.
                                    oRA = clRowData.GetRowForAddNew(DataBlock, xtbl.RU.Table)
                                    oRA.SetFieldData("R8803", GetFieldData(oDiffRow, oRowNew, oRowOld, "I3802").ValueDate)
                                    oRA.SetFieldData("R8800", $"Wert berechnet durch Posten ""{oTI.FieldData("I2800").ValueString}""" & strDIText)
                                    oRA.SetFieldData("R86R7", oTI.FieldData("I26R7").ValueString)
                                End If
                                Dim oClsRisikoübersicht As New clRiskAssessment(DataBlock, oRA)
                                ' When this condition fails the value is dropped without any
                                ' message.
                                If oClsRisikoübersicht.Completed = oClsRisikoübersicht.ValidUntil AndAlso oClsRisikoübersicht.Approved Is Nothing Then
                                    If mdTools.IsNotEmpty(GetFieldData(oDiffRow, oRowNew, oRowOld, "I3806").ValueString) Then
                                        oClsRisikoübersicht.Comment = GetFieldData(oDiffRow, oRowNew, oRowOld, "I3806").ValueString
                                    End If

                                    ' "R8813" sets evaluation type 2 and, if empty, the rating
                                    ' source; the five listed value fields set type 1; any other
                                    ' field keeps the existing type.
                                    oClsRisikoübersicht.SetField(oFMEntry.FieldID, GetFieldData(oDiffRow, oRowNew, oRowOld, "I3801").ValueDecimal)
                                    If oFMEntry.FieldID = "R8813" Then
                                        oClsRisikoübersicht.EvaluationType = 2
                                        If mdTools.IsEmpty(oClsRisikoübersicht.RatingSource) Then
                                            oClsRisikoübersicht.RatingSource = "Berechnung"
                                        End If
                                    ElseIf oFMEntry.FieldID.IsAnyOf({"R8804", "R8808", "R8807", "R8810", "R8811"}) Then
                                        oClsRisikoübersicht.EvaluationType = 1
                                    End If
                                    ' Username and NextEvaluation are filled only when empty, so
                                    ' values already present are kept.
                                    If mdTools.IsEmpty(oClsRisikoübersicht.Username) Then
                                        oClsRisikoübersicht.Username = User.UserID
                                    End If
                                    If oClsRisikoübersicht.NextEvaluation Is Nothing Then
                                        oClsRisikoübersicht.NextEvaluation = oClsRisikoübersicht.GetNextEvaluationDate
                                    End If

                                    ' Recalculated after all fields are set, so the class and
                                    ' weighted value saved next reflect the new input.
                                    oClsRisikoübersicht.RecalculateClass()
                                    oClsRisikoübersicht.RecalculateWertGewichtet()
                                    oClsRisikoübersicht.Save(DataBlock)
                                End If

                            End If
                        End If
                    Next
                End If
            End If
        End If

        ' Delete path: the old row supplies every value directly.
        If oRowNew Is Nothing AndAlso oRowOld IsNot Nothing Then
            If oRowOld.FieldData("I3809").ValueIntegerNullable.HasValue Then
                ' Datenherkunft "manuell" überprüfen
                If oRowOld.FieldData("I3809").ValueInteger = 0 Then
                    Dim lstDataI = DataBlock.DataEngine.GetRowDataList("SELECT * FROM AIFM_TI_TimeseriesItem WHERE TI_DataKey = @DataKey AND TI_Owner = @Owner AND TI_Type = 0", {DBLayer.NewParameter("DataKey", oRowOld.FieldData("I3805").ValueInteger), DBLayer.NewParameter("Owner", oRowOld.Owner)}, True, True)

                    For Each oTI As clRowData In lstDataI
                        If mdTools.IsNotEmpty(oTI.FieldData("I26R7").ValueString) Then
                            Dim oFMEntry = FieldMap.FieldbyRealName(oTI.FieldData("I2808").ValueString)
                            If oFMEntry IsNot Nothing Then
                                Dim qRU As New clSQLQueryNew(xtbl.RU.Table)

                                qRU.Where.AddSimplePart("R8803", oRowOld.FieldData("I3802").ValueDate)
                                qRU.Where.AddSimplePart("R86R7", oTI.FieldData("I26R7").ValueString)
                                Dim oRA As clRowData = qRU.GetFirstRowData(DataBlock)
                                If oRA IsNot Nothing Then
                                    ' For a confirmed value ("R8910" filled) the user is asked; a
                                    ' result of 2000 returns at once and leaves this and all
                                    ' remaining RU rows in place, while any other answer deletes.
                                    If Not oRA.FieldData("R8910").Empty AndAlso mdTools.ShowInfo(mdForm.GetRunningMainForm, _T("Achtung"), _T("Der zu löschende Wert wurde schon von einem Benutzer bestätigt. Möchten Sie den Wert dennoch löschen?"), Nothing, Nothing, {"Ja", "Nein"}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1) = 2000 Then
                                        Return Nothing
                                    End If
                                    oRA.Delete(DataBlock)
                                End If

                            End If
                        End If
                    Next
                End If
            End If

        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Same resolution as in the rights handler: the new row for inserts, otherwise the diff, then
    ''' the old row, and an empty clFieldData when the field or rows are missing.
    ''' </summary>
    Private Function GetFieldData(oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strFieldID As String) As clRowData.clFieldData
        If oDiffRow Is Nothing AndAlso oRowOld Is Nothing AndAlso oRowNew IsNot Nothing Then
            If Not oRowNew.ContainsField(strFieldID) Then
                Return New clRowData.clFieldData(strFieldID, Nothing)
            Else
                Return oRowNew.FieldData(strFieldID, Nothing)
            End If
        ElseIf oRowOld IsNot Nothing Then
            If oDiffRow IsNot Nothing AndAlso oDiffRow.ContainsField(strFieldID) Then
                Return oDiffRow.FieldData(strFieldID, Nothing)
            Else
                If Not oRowOld.ContainsField(strFieldID) Then
                    Return New clRowData.clFieldData(strFieldID, Nothing)
                Else
                    Return oRowOld.FieldData(strFieldID, Nothing)
                End If
            End If
        Else
            Return New clRowData.clFieldData(strFieldID, Nothing)
        End If
    End Function

End Class

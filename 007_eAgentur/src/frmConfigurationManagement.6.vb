' Removes a fixed set of default forms from the repository, and only for the system configuration
' list. The code matches loaded elements by their local row key and confirms those keys against
' the CF table. It then asks the user and, on consent, commits the matching elements through
' CommitChangesAsync with a fixed message.
Partial Public Class frmConfigurationManagement
    Inherits frmManagedForm

    Public Async Function RemoveDefaultFormsAsync() As Task

        ' Any other configuration type returns at once without a query or prompt.
        If SelectedConfigType() <> mdConfigurationManagement.enConfigType.enSystemConfig Then Return

        Dim dicElements As New Dictionary(Of String, clConfigurationElement)

        ' Matching elements are indexed by key so that database results can be mapped back;
        ' Dictionary.Add throws if two elements share a key.
        For Each oElement As clConfigurationElement In Me.CurrentList.Where(Function(oE) ExtensionMethods.IsAnyOf(oE.GetLocalRow(Me.DataBlock).Key,
            {"EASOFTIV.ea.Postausgang.Produktzuordnung.xft",
            "EASOFTIV.ea.Postausgang.Produktvorgabe.xft",
            "EASOFTIV.ea.Postausgang.Zusatzleistungen.xft",
            "EASOFTIV.ea.Postausgang.Produktzuordnung2.xft",
            "EASOFTIV.ea.Postausgang.Produktvorgabe2.xft",
            "EASOFTIV.ea.Postausgang.Zusatzleistungen2.xft",
            "EASOFTIV.ea.Postausgang.Zusatzblatt.xft",
            "EASOFTIV.ea.Postausgang.Zusatzblatt2.xft",
            "EASOFTIV.ea.Postausgang.HauptFrm.xft",
            "ea.Postausgang.Zusatzleistungen.xft"
             }))
            dicElements.Add(oElement.GetLocalRow(Me.DataBlock).Key, oElement)
        Next

        Dim oQuery = New clSQLQueryNew(xtbl.CF.Table, enSqlFlags.None)

        oQuery.Fields.Add("91000")
        oQuery.Where.AddSimplePart("91500", 0)
        ' Selects field 91000 of CF rows where 91500 is 0 and 91000 is one of the collected keys.
        oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionIn("91000", dicElements.Keys.ToArray))

        Dim lstElements As New List(Of clConfigurationElement)
        Dim lstFormNames As New List(Of String)

        Dim oFormList = Me.DataBlock.GetDataEngine.GetListFromQuery(oQuery)
        ' Nothing means the query failed; an empty result instead ends silently at the count
        ' check.
        If oFormList Is Nothing Then
            ShowInfo(_T("Fehler bei der Ermittlung der Standardformulare aus der Datenbank"), _T(""), Nothing, Nothing, Nothing)
            Return
        End If
        For Each oForm In oFormList
            ' Both lists are filled together, so their names and elements stay in the same order.
            If dicElements.ContainsKey(MakeText(oForm)) Then
                lstFormNames.Add(MakeText(oForm))
                lstElements.Add(dicElements(MakeText(oForm)))
            End If
        Next
        If lstElements.Count <= 0 Then Return
        ' The text after the pipe is the returned button id; only 1000 proceeds.
        If ShowInfo(_T("Folgende Standardoberflächen sollen aus dem Repository entfernt werden?"), _T(""), String.Join(MakeText(vbCrLf), lstFormNames.ToArray), Nothing, {_T("Ja") & "|1000", _T("Nein") & "|2000"}) <> 1000 Then Return

        ' The grid and list are read through Invoke so they come from the UI thread.
        Await mdConfigurationManagement.CommitChangesAsync(Me.DataBlock, Me.oGit, lstElements, "Standardoberflächen aus dem Repository entfernt", Me.ProgressBar.Progress, True, Me.Invoke(Function() CType(Me.CurrentGrid, ucDataGridView)), Me.Invoke(Function() Me.CurrentList()), False)

        Return

    End Function

End Class

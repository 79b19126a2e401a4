''' <summary>
''' Hilfsfunktionen für Links, Fortschrittsanzeige und Hintergrundaufgaben der Oberfläche (Teil von mdTools).
''' </summary>
Partial Public Module mdTools

    ''' <summary> Folgt dem Link einer Tabellenspalte. arrParams: gebundene Zeile, Linktext (Schlüssel oder Datei),
    ''' Ziel (Owner des Schlüssels), Zieltabelle, Spaltenname der Linkspalte.
    ''' </summary>
    Public Sub FollowLink(ByVal nType As enLinkType, ByVal arrParams As Object())
        Dim strLinkText As String = MakeText(arrParams(1))
        Dim strTarget As String = MakeText(arrParams(2))
        Dim oTable As TableMap.Entry = TableMap(MakeText(arrParams(3)))
        Dim oDataBlock As clDataBlock = DefaultSessionInfo.DataBlock
        Select Case nType
            Case enLinkType.enFile
                ShellExecute("OPEN", strLinkText)
            Case enLinkType.enDrillDown
                ' Die Zieltabelle wird über den Join zum Feld der Linkspalte auf den angeklickten Datensatz gefiltert.
                Dim strProperty As String = MakeText(arrParams(4))
                If strProperty.StartsWith("FID") Then strProperty = strProperty.Substring(3)
                Dim oField As FieldMap.Entry = FieldMap.FieldLookup(strProperty)
                Dim frm As New frmDrillDown(oDataBlock, oTable.TableID, If(oField Is Nothing, Nothing, oTable.GetRelevantJoin(oField)),
                                            New clRowIdentifier(strLinkText, strTarget, If(oField Is Nothing, oTable, oField.Table)), 0)
                frm.ShowWithPos()
            Case Else
                clMRUList.Navigate(oDataBlock, New clRowIdentifier(strLinkText, strTarget, oTable))
        End Select
    End Sub

    ''' <summary> Zeigt ein Fortschrittsfenster über oParent mit strMessage und startet die Zeitmessung;
    ''' Dispose beendet es. nProgressMax unter 1 zählt als 1.
    ''' </summary>
    Public Function ProgressBegin(ByVal nProgressMax As Integer, ByVal strMessage As String, ByVal oParent As clFormWrapper) As clProgressCallback
        Dim oCallback As New clProgressCallback(nProgressMax, oParent)
        oCallback.Message = strMessage
        Return oCallback
    End Function

    ''' <summary> Führt action als Aufgabe im Thread-Pool aus.
    ''' </summary>
    Public Function RunFuncAsync(ByVal action As Action) As Task
        Return Task.Run(action)
    End Function

    ''' <summary> Teilt strTupel beim ersten cSeparator: strTupel behält den Teil davor, zurück kommt der Rest
    ''' (Nothing ohne Trenner). "51;Alias" wird zu "51" und gibt "Alias" zurück.
    ''' </summary>
    Public Function SplitTupel(ByRef strTupel As String, ByVal cSeparator As Char) As String
        Dim nPos As Integer = If(strTupel Is Nothing, -1, strTupel.IndexOf(cSeparator))
        If nPos < 0 Then Return Nothing
        Dim strRest As String = strTupel.Substring(nPos + 1)
        strTupel = strTupel.Substring(0, nPos)
        Return strRest
    End Function

End Module

' Builds report files for a corporation from one report header and an array of report-part
' records. The constructor wraps the raw rows. GetMeldungen then walks the parts in order, derives
' a file name per fund and generates each part's XML. Results are collected into a dictionary
' keyed by file name.
Imports eAgentur
Imports garveLin.Meldewesen

Namespace Global.eAgentur
    Partial Public Class clReportingBBkAWS
        Inherits clReportingBBk


        Private Const quote As String = """"

        Public Sub New(oDataBlock As clDataBlock, oKonzern As clRowData, oGS As clRowData, oMeldungsKopf As clRowData, arrMeldungen As clRowData())
            Me.DataBlock = oDataBlock
            Me.Gesellschaft = New clCorporation(Me.DataBlock, oGS)
            ' The group corporation is optional and stays unset when no row is passed.
            If oKonzern IsNot Nothing Then
                Me.Konzern = New clCorporation(oDataBlock, oKonzern)
            End If
            Me.Meldung = New clBBk(Me.DataBlock, oMeldungsKopf)
            ' Each part row is wrapped once here, so GetMeldungen reuses these objects; a null
            ' array makes Select throw.
            MeldungsTeile = arrMeldungen.Select(Function(x) New clBBkAWS_Kx(oDataBlock, x)).ToArray
            Meldung.SetDefaults()
        End Sub

        ''' <summary>
        ''' Return one Meldungsdatei for each Fund/Produkt in the given period
        ''' </summary>
        Public Function GetMeldungen(Optional oProgress As clProgressCallback = Nothing) As Dictionary(Of String, clFileTransmission)
            Dim oRet = New Dictionary(Of String, clFileTransmission)
            For Each oMeldungsTeil In MeldungsTeile
                oMeldungsTeil.SetDefaults()
                Dim oFonds = New clFonds(DataBlock, oMeldungsTeil.Produkt)
                Dim strFileName = GetFilename(Meldung, oFonds)
                ' Two parts mapping to the same file name abort the whole run: every file already
                ' built is discarded and an empty dictionary is returned.
                If oRet.ContainsKey(strFileName) Then
                    ShowInfo(mdGlobals._T("", Nothing), _TF("Für das Produkt {0} soll für die Periode eine zweite Meldung erstellt werden. Pro Produkt ist maximal eine Meldung möglich. Bei 2 Meldungsdatensätzen ist die gleiche Bundesbank-Firmennummer (Produkt) hinterlegt.", oFonds.Key))
                    Return New Dictionary(Of String, clFileTransmission)
                End If
                ' Blocking on Result makes each XML finish before the next part starts.
                oRet.Add(GetFilename(Meldung, oFonds), GetXMLAsync(oMeldungsTeil, oFonds, oProgress).Result)
            Next
            Return oRet
        End Function

    End Class
End Namespace

''' <summary>
''' Eintrag der Druckhistorie: ein Spooler-Eintrag mit Auswahlhaken und dem Namen des Empfängers.
''' </summary>
Public Class clPrintHistorySpoolEntry
    Inherits clSpool

    Private ReadOnly moAddressCache As clBackgroundFillingCache(Of clAddress)

    ''' <summary>
    ''' Gewählt für das erneute Senden
    ''' </summary>
    Public Property Checked As Boolean

    Friend Sub New(oDataBlock As clDataBlock, oRow As clRowData, oAddressCache As clBackgroundFillingCache(Of clAddress))
        MyBase.New(oDataBlock, oRow)
        moAddressCache = oAddressCache
    End Sub

    ''' <summary>
    ''' Name des Empfängers (Adresse AddressID); jede Adresse wird einmal geladen.
    ''' </summary>
    Public ReadOnly Property Recipient As String
        Get
            If String.IsNullOrEmpty(AddressID) Then Return ""
            Dim oAddress = moAddressCache.GetEntry(AddressID, Function() New clAddress(DataBlock, New clRowIdentifier(AddressID, xtbl.AD.Table)), Nothing)
            Return If(oAddress Is Nothing, "", oAddress.GetFieldData("B0890", Nothing).ValueString)
        End Get
    End Property

End Class

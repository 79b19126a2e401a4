''' <summary>
''' Tabellenobjekt DMS-Verwaltung 'Gruppenreferenz' [6D]
''' </summary>
Public Class clSaldoGroupReference

    Inherits clRowObjectsBase

    ''' <summary>
    ''' Tabellen-ID für diese Klasse [6D]
    ''' </summary>
    Public Overrides ReadOnly Property TableID As String
        Get
            ' Every FieldID on this class starts with this table ID, "6D".
            Return "6D"
        End Get
    End Property

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal DataBlock As clDataBlock)
        MyBase.New(DataBlock)
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal DataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub

    ''' <summary>
    ''' Objekt-Id [6D000]
    ''' </summary>
    <FieldID("6D000")>
    Public Property ID() As String
    ''' <summary>
    ''' Einnahmegruppe [6D66B]
    ''' </summary>
    <FieldID("6D66B")>
    Public Property Group() As Integer
    ''' <summary>
    ''' Saldogruppe [6D66C]
    ''' </summary>
    <FieldID("6D66C")>
    Public Property Saldo() As Integer
    ''' <summary>
    ''' Schreibgeschützt [6D906]
    ''' </summary>
    <FieldID("6D906")>
    Public Property [ReadOnly]() As Boolean

End Class

''' <summary>
''' Objekt zur Beteiligungstransaktion - 8A
''' </summary>
Public Class clShareTransaction : Inherits clRowObjectsBase

    ''' <summary>
    ''' Tabellen-ID für diese Klasse [8A]
    ''' </summary>
    Public Overrides ReadOnly Property TableID As String
        Get
            ' Every FieldID on this class starts with this table ID, "8A".
            Return "8A"
        End Get
    End Property

    ''' <summary>
    ''' Beteiligungsnummer
    ''' </summary>
    <FieldID("8A680")>
    Public Property BeteiligungsNr As String
    ''' <summary>
    ''' Vertragsnummer
    ''' </summary>
    <FieldID("8A620")>
    Public Property VertragsNr As String
    ''' <summary>
    ''' Transaktionsbestandteil
    ''' </summary>
    <FieldID("8A66A")>
    Public Property TransactionSet As Integer?
    ''' <summary>
    ''' Beteiligungsart
    ''' </summary>
    <FieldID("8A68C")>
    Public Property ShareType As String
    ''' <summary>
    ''' Transaktionsdatum
    ''' </summary>
    <FieldID("8A800")>
    Public Property TransactionDate As Date?
    ''' <summary>
    ''' Beschreibung
    ''' </summary>
    <FieldID("8A801")>
    Public Property Description As String
    ''' <summary>
    ''' Transaktionsart
    ''' </summary>
    <FieldID("8A660")>
    Public Property TransactionID As String
    ''' <summary>
    ''' Anzahl Anteile
    ''' </summary>
    <FieldID("8A802")>
    Public Property ShareCount As Decimal?
    ''' <summary>
    ''' Preis je Anteil
    ''' </summary>
    <FieldID("8A803")>
    Public Property SharePrice As Decimal?
    ''' <summary>
    ''' Währung
    ''' </summary>
    <FieldID("8A664")>
    Public Property Currency As String
    ''' <summary>
    ''' Überweisungsid
    ''' </summary>
    <FieldID("8A804")>
    Public Property TransferID As String
    ''' <summary>
    ''' Applikationskonto
    ''' </summary>
    <FieldID("8A619")>
    Public Property BankAccountUsageID As String
    ''' <summary>
    ''' Bankkonto
    ''' </summary>
    <FieldID("8A6B2")>
    Public Property BankAccountID As String
    ''' <summary>
    ''' Vertrieb
    ''' </summary>
    <FieldID("8A724")>
    Public Property Vertrieb As String
    ''' <summary>
    ''' Parent-Anteilsart
    ''' </summary>
    <FieldID("8A68A")>
    Public Property ParentID As String
    ''' <summary>
    ''' Anteilsno von
    ''' </summary>
    <FieldID("8A805")>
    Public Property NrFrom As Integer?
    ''' <summary>
    ''' Anteilsno bis
    ''' </summary>
    <FieldID("8A806")>
    Public Property NrUntil As Integer?
    ''' <summary>
    ''' Gültigkeit von
    ''' </summary>
    <FieldID("8A807")>
    Public Property ValidFrom As Date?
    ''' <summary>
    ''' Gültigkeit bis
    ''' </summary>
    <FieldID("8A808")>
    Public Property ValidUntil As Date?
    ''' <summary>
    ''' Zertifikat
    ''' </summary>
    <FieldID("8A809")>
    Public Property Zertifikat As Integer?
    ''' <summary>
    ''' Die Anteile pro Anteil haben «» Euro gekostet
    ''' </summary>
    <FieldID("8A810")>
    Public Property PurchasePrice As Double?
    ''' <summary>
    ''' Die Anteile wurden mit Verkaufsvertrag vom «» für «» € verkauft
    ''' </summary>
    <FieldID("8A811")>
    Public Property SellPrice As Double?
    ''' <summary>
    ''' Anmeldevertrag vom
    ''' </summary>
    <FieldID("8A812")>
    Public Property DatePurchaseContract As Date?
    ''' <summary>
    ''' Ursr. Erwerb
    ''' </summary>
    <FieldID("8A813")>
    Public Property DateUrsprErwerb As Date?

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    ''' <summary>
    ''' Die Beteiligungsart auslesen
    ''' </summary>
    Public Function GetShareType() As clShareType
        ' Looks up the share type in table 8C by ShareType and Owner on every call; the result is
        ' not cached on this record.
        Return New clShareType(DataBlock, DataBlock.QueryRow(New clRowIdentifier(ShareType, Owner, "8C"), False))
    End Function

    Friend Function GetContract() As clContract
        ' Builds a new contract from VertragsNr and Owner on each call, so repeated calls do not
        ' share one instance.
        Return New clContract(DataBlock, VertragsNr, Owner)
    End Function

    ''' <summary>
    ''' Anzahl Anteile Fifo entnommen, wenn es sich um einen Eigentümer handelt
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetFiFoRemainingShareCount() As Decimal

        ' Sums this record's own share count with field 8A802 across the rows whose 8A68A equals
        ' this record's Key and whose 8A999 equals Owner. For example, 100 here and -130 across
        ' those rows gives -30.
        Dim SumShareCount As Decimal = MakeDecimal(ShareCount, Nothing) + MakeDecimal(DataBlock.GetDom("8A802", enDOMFunction.DOMSum, "8A68A," & Key & "&8A999," & Owner, Nothing, Nothing, False), Nothing)

        ' Zero or a negative sum is clamped, so callers never get a negative remaining count; the
        ' -30 above comes back as 0.
        If SumShareCount > 0 Then
            Return SumShareCount
        Else
            Return 0
        End If

    End Function

End Class

''' <summary>
''' Stopwatch für Lauftzeitmessung
''' </summary>
Public Class clStopWatch : Implements IDisposable

    ''' <summary>
    ''' Auf datetime starten
    ''' </summary>
    ''' <remarks></remarks>
    Dim datetimeStart As Date

    Dim MsgOnDispose As String = Nothing

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        Reset()
    End Sub

    ''' <summary>
    ''' Constructor mit Message, die bei Dispose geschrieben wird.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal MsgOnDispose As String)
        Me.MsgOnDispose = MsgOnDispose
        ' Timing starts at construction, so within a Using block the trace on Dispose covers the
        ' whole block.
        Reset()
    End Sub

    ''' <summary>
    ''' Resetten
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Reset()
        ' Date.Now is local wall-clock time, so a clock or daylight-saving change between Reset
        ' and Lap shifts the measured span.
        datetimeStart = Date.Now
    End Sub

    ''' <summary>
    ''' timespan ausgeben
    ''' </summary>
    ''' <remarks></remarks>
    Public Function Lap() As TimeSpan
        ' Measures from the last Reset, which the constructors also call, and does not stop the
        ' watch. Repeated calls give growing spans.
        Return Date.Now.Subtract(datetimeStart)
    End Function

    ''' <summary>
    ''' Trace.WriteLine time
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TraceTime(Optional ByVal msg As String = "")
        Dim elapsed As TimeSpan = Lap()
        ' The " sec" inside the format is literal text, and msg is prefixed with no separator. For
        ' example, 1234 ms with msg "Load " prints "Load 1.23 sec".
        Diagnostics.Trace.WriteLine($"{msg}{elapsed.TotalMilliseconds / 1000:0.00 sec}")
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

    ''' <summary>
    ''' Dispose
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IDisposable.Dispose

        ' Only the message constructor sets MsgOnDispose, so a watch built with the default
        ' constructor writes nothing on Dispose. An empty message still writes the time.
        If MsgOnDispose IsNot Nothing Then
            TraceTime(MsgOnDispose)
        End If

        System.GC.SuppressFinalize(Me)
    End Sub  ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren..
#End Region

End Class

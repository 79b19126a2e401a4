' Maps one row of table G0 to typed properties: each FieldID attribute ties a property to a stored
' field, and Address is mapped by a FieldJoin. The shared booking methods turn values that are not
' yet booked into transactions. Each value's type row (table G1, keyed by WertArt and Owner)
' produces the transactions, optionally with a calc item and its run when Transaction is set. All
' transactions from one call are gathered first and written in a single bulk save at the end.
Imports System.Collections.Generic

<TableID("G0")>
Partial Public Class clFondsValue
    Inherits clRowObjectsBase

#Region "constructor"
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    ''' <summary>
    ''' Binds the object to a data block and an existing row; loading the field values is left to
    ''' the base class.
    ''' </summary>
    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

#End Region

#Region "properties"
    ''' <summary>
    ''' The override only attaches field ID 6I999 and the column style attribute; reading and
    ''' writing pass straight through to the base property.
    ''' </summary>
    <FieldID("6I999")>
    <mdColumnStyle.ColumnStyle>
    Public Overrides Property Owner() As String
        Get
            Return MyBase.Owner
        End Get
        Set(ByVal value As String)
            MyBase.Owner = value
        End Set
    End Property

    Private _VertragsNr As String
    <FieldID("G0620")>
    Public Property VertragsNr() As String
        Get
            Return _VertragsNr
        End Get
        Set(ByVal value As String)
            _VertragsNr = value
        End Set
    End Property

    Private _BeteiligungsNr As String
    <FieldID("G0680")>
    Public Property BeteiligungsNr() As String
        Get
            Return _BeteiligungsNr
        End Get
        Set(ByVal value As String)
            _BeteiligungsNr = value
        End Set
    End Property

    Private _Bezeichner As String
    <FieldID("G0930")>
    Public Property Bezeichner() As String
        Get
            Return _Bezeichner
        End Get
        Set(ByVal value As String)
            _Bezeichner = value
        End Set
    End Property

    Private _Address As clRowIdentifier
    ''' <summary>
    ''' Unlike the other properties, this one is mapped by a FieldJoin with three IDs rather than a
    ''' single FieldID, and it holds a row identifier instead of a plain value.
    ''' </summary>
    <FieldJoin("G06B0", "G07B0", "B0")>
    Public Property Address() As clRowIdentifier
        Get
            Return _Address
        End Get
        Set(ByVal value As clRowIdentifier)
            _Address = value
        End Set
    End Property

    ''' <summary>
    ''' BookValues looks up a calc item for this value only when Transaction has a value; when it is
    ''' Nothing the value is booked without an item or run.
    ''' </summary>
    Private _Transaction As Integer?
    <FieldID("G066A")>
    Public Property Transaction() As Integer?
        Get
            Return _Transaction
        End Get
        Set(ByVal value As Integer?)
            _Transaction = value
        End Set
    End Property

    ''' <summary>
    ''' BookValues uses this together with Owner as the key of the value type row in table G1 that
    ''' performs the booking.
    ''' </summary>
    Private _WertArt As String
    <FieldID("G06G1")>
    Public Property WertArt() As String
        Get
            Return _WertArt
        End Get
        Set(ByVal value As String)
            _WertArt = value
        End Set
    End Property


    Private _ParentID As String
    <FieldID("G06G0")>
    Public Property ParentID() As String
        Get
            Return _ParentID
        End Get
        Set(ByVal value As String)
            _ParentID = value
        End Set
    End Property


    Private _WertArtZusatz As String
    <FieldID("G0811")>
    Public Property WertArtZusatz() As String
        Get
            Return _WertArtZusatz
        End Get
        Set(ByVal value As String)
            _WertArtZusatz = value
        End Set
    End Property

    Private _Anlass As String
    <FieldID("G0810")>
    Public Property Anlass() As String
        Get
            Return _Anlass
        End Get
        Set(ByVal value As String)
            _Anlass = value
        End Set
    End Property

    Private _BuchungsText As String
    <FieldID("G0800")>
    Public Property BuchungsText() As String
        Get
            Return _BuchungsText
        End Get
        Set(ByVal value As String)
            _BuchungsText = value
        End Set
    End Property

    ''' <summary>
    ''' Not mapped to a field itself: it is a non-null view of BuchungsSummeNullable, returning 0
    ''' when that is Nothing. Setting it always stores a value, so assigning 0 leaves the nullable
    ''' holding 0 rather than Nothing.
    ''' </summary>
    Public Property BuchungsSumme As Decimal
        Get
            Return If(Not BuchungsSummeNullable.HasValue, 0, BuchungsSummeNullable.Value)
        End Get
        Set(value As Decimal)
            BuchungsSummeNullable = value
        End Set
    End Property

    ''' <summary>
    ''' This is the stored field G0801 behind BuchungsSumme.
    ''' </summary>
    Private _BuchungsSummeNullable As Decimal?
    <FieldID("G0801")>
    Public Property BuchungsSummeNullable() As Decimal?
        Get
            Return _BuchungsSummeNullable
        End Get
        Set(ByVal value As Decimal?)
            _BuchungsSummeNullable = value
        End Set
    End Property

    Private _BuchungsDatum As Date?
    <FieldID("G0802")>
    Public Property BuchungsDatum() As Date?
        Get
            Return _BuchungsDatum
        End Get
        Set(ByVal value As Date?)
            _BuchungsDatum = value
        End Set
    End Property

    Private _BelegNr As String
    <FieldID("G0803")>
    Public Property BelegNr() As String
        Get
            Return _BelegNr
        End Get
        Set(ByVal value As String)
            _BelegNr = value
        End Set
    End Property

    Private _Bewertung As Decimal?
    <FieldID("G0804")>
    Public Property Bewertung() As Decimal?
        Get
            Return _Bewertung
        End Get
        Set(ByVal value As Decimal?)
            _Bewertung = value
        End Set
    End Property

    Private _BewertungStartDatum As Date?
    <FieldID("G0807")>
    Public Property BewertungStartDatum() As Date?
        Get
            Return _BewertungStartDatum
        End Get
        Set(ByVal value As Date?)
            _BewertungStartDatum = value
        End Set
    End Property

    Private _BewertungEndeDatum As Date?
    <FieldID("G0812")>
    Public Property BewertungEndeDatum() As Date?
        Get
            Return _BewertungEndeDatum
        End Get
        Set(ByVal value As Date?)
            _BewertungEndeDatum = value
        End Set
    End Property

    Private _BewertungProzent As Decimal?
    <FieldID("G0808")>
    Public Property BewertungProzent() As Decimal?
        Get
            Return _BewertungProzent
        End Get
        Set(ByVal value As Decimal?)
            _BewertungProzent = value
        End Set
    End Property

    Private _KorrekturSumme As Decimal?
    <FieldID("G0809")>
    Public Property KorrekturSumme() As Decimal?
        Get
            Return _KorrekturSumme
        End Get
        Set(ByVal value As Decimal?)
            _KorrekturSumme = value
        End Set
    End Property

    Private _Bemerkung As String
    <FieldID("G0806")>
    Public Property Bemerkung() As String
        Get
            Return _Bemerkung
        End Get
        Set(ByVal value As String)
            _Bemerkung = value
        End Set
    End Property

    Private _Veraltet As Boolean
    <FieldID("G0805")>
    Public Property Veraltet() As Boolean
        Get
            Return _Veraltet
        End Get
        Set(ByVal value As Boolean)
            _Veraltet = value
        End Set
    End Property

    Private _Periode As String
    <FieldID("G062B")>
    Public Property Periode() As String
        Get
            Return _Periode
        End Get
        Set(ByVal value As String)
            _Periode = value
        End Set
    End Property

    Private _Verbucht As Boolean
    ''' <summary>
    ''' Field G0502 is the one the booking methods test to detect an already booked value; they read
    ''' it through GetFieldData on the data block, not through this property.
    ''' </summary>
    <FieldID("G0502")>
    Public Property Verbucht() As Boolean
        Get
            Return _Verbucht
        End Get
        Set(ByVal value As Boolean)
            _Verbucht = value
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Single-value entry point. Unlike BookValues, which silently skips booked values, it throws
    ''' when the value is already booked. It passes the value's Owner as the product argument.
    ''' </summary>
    Public Shared Sub BookValue(ByVal oDataBlock As clDataBlock, ByVal oValue As clFondsValue, Optional ByVal oProgress As clProgressCallback = Nothing)
        If oValue.GetFieldData("G0502", oDataBlock).ValueBoolean Then Throw New ArgumentException(_TF("Der Wert ist bereits verbucht ({0})", oValue.Key))

        BookValues(oDataBlock, {oValue}, oValue.Owner, oProgress)
    End Sub

    ''' <summary>
    ''' Books each value in the array through its value type, then saves all resulting transactions
    ''' together. Because nothing is written until after the loop, an exception for any value leaves
    ''' earlier values in the batch unsaved as well.
    ''' </summary>
    Public Shared Sub BookValues(ByVal oDataBlock As clDataBlock, ByVal arrValues() As clFondsValue, ByVal strProdukt As String, Optional ByVal oProgress As clProgressCallback = Nothing)
        Dim lstTransactions As New List(Of clFondsTransaction)

        If oProgress IsNot Nothing Then oProgress.ProgressMax = arrValues.Length

        ' Counts values for the progress text. Skipped values continue before the increment, so
        ' the next message repeats the same number.
        Dim i As Integer = 1

        For Each oValue In arrValues
            If oProgress IsNot Nothing Then oProgress.Increment(1, _TF("Verbuche Wert {0}/{1}", i, arrValues.Length))

            ' Already booked values are skipped without error, so passing a mixed array is
            ' allowed.
            If oValue.GetFieldData("G0502", oDataBlock).ValueBoolean Then Continue For

            ' A True result from CheckUniqueID means the identifier is not yet in use, that is,
            ' the value row was never stored. Such a value cannot be booked and aborts the whole
            ' call.
            If oDataBlock.GetDataEngine.CheckUniqueID(oValue.Identifier) Then
                Throw New ArgumentException(_TF("Der Wert {0} existiert nicht", oValue.Key))
            End If

            ' Builds the key of the G1 row from WertArt and Owner. For example, WertArt "A" and
            ' Owner "X" give the identifier ("A", "X", "G1").
            Dim oType As New clFondsValueType(oDataBlock, New clRowIdentifier(oValue.WertArt, oValue.Owner, "G1"))
            Dim oItem As clFondsCalcItem = Nothing
            Dim oRun As clFondsCalcRun = Nothing
            ' oItem and oRun stay Nothing when Transaction is empty or no matching calc item is
            ' found, and the value type receives them that way.
            If oValue.Transaction IsNot Nothing Then
                oItem = clFondsCalcItem.GetFondsCalcItem(oDataBlock, oValue)
                If oItem IsNot Nothing Then
                    oRun = oItem.Run
                End If
            End If

            ' Transactions are only collected here; nothing is written until the bulk save after
            ' the loop.
            lstTransactions.AddRange(oType.BookValue(oValue, oItem, oRun))

            i += 1

            ' Leaving here on user cancellation skips the bulk save, so none of the transactions
            ' collected so far are written.
            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Exit Sub
        Next

        ' One bulk save stores every collected transaction. If the array is empty or every value
        ' was already booked, the save runs with an empty list.
        Dim oBulk As New clRowObjectsBulk
        oBulk.AddSave(lstTransactions)
        oBulk.Save(oDataBlock, Nothing, Nothing, True, Nothing)

    End Sub

End Class

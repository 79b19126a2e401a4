' Maps a data-block row of table 6N onto typed properties through FieldID attributes and computes
' one depreciation round for a contract. CalcRound takes the depreciation already booked and a
' period, and returns the remaining value before, the amount for the period and the remaining
' value after, or Nothing when no round applies. A nested definition class holds the calculation
' settings and round-trips them as Windows-1252 XML through one shared XmlSerializer.
' GetDepreciationDefinition parses such a string.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

<TableID("6N")>
Public Class clDepreciation
    Inherits clRowObjectsBase

    Public Enum enTypeOfValue
        ValueKind
        Balance
    End Enum

    Public Enum enParameterTypes
        AccountBalance
        Price
    End Enum

    Public Enum enAcquisitionCostsType
        Standard
        ValueKind
        Balance
    End Enum

    Public Sub New()
    End Sub

    Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub

    <FieldID("6N620")> Public Property VertragsNr As String
    <FieldID("6N6G1")> Public Property WertArt As String
    <FieldID("6N812")> Public Property WertArtZusatz As String
    <FieldID("6N801")> Public Property Anlass As String
    <FieldID("6N800")> Public Property Name As String
    <FieldID("6N802")> Public Property Bemerkung As String
    <FieldID("6N803")> Public Property AfABeginn As Date?
    <FieldID("6N804")> Public Property AfAEnde As Date?
    <FieldID("6N805")> Public Property OrigBeginn As Date?
    <FieldID("6N806")> Public Property OrigEnde As Date?
    <FieldID("6N807")> Public Property Basis As Decimal?
    <FieldID("6N808")> Public Property Start As Decimal?
    <FieldID("6N809")> Public Property Prozent As Decimal?
    <FieldID("6N810")> Public Property Degressiv As Boolean
    <FieldID("6N811")> Public Property Inaktiv As Boolean


    ''' <summary>
    ''' Basis and Prozent are required. A missing AfABeginn, or a period starting after AfAEnde,
    ''' yields Nothing. The sign of Basis sets the direction, and a negative Basis is handled as the
    ''' mirror image of a positive one.
    ''' </summary>
    Public Function CalcRound(AbschreibungSum As Decimal, dStartdate As Date?, dEndDate As Date?) As clDepricationRound
        If Not Basis.HasValue Then Throw New mimevel.common.Exceptions.MimevelException(_TF("Datenfehler bei Vertrag {0}: Die Basis der Abschreibung ist nicht befüllt.", VertragsNr))
        If Not Prozent.HasValue Then Throw New mimevel.common.Exceptions.MimevelException(_TF("Datenfehler bei Vertrag {0}: Die Prozentangabe der Abschreibung ist nicht befüllt.", VertragsNr))
        If Not AfABeginn.HasValue Then Return Nothing
        If AfAEnde.HasValue AndAlso dStartdate.HasValue AndAlso dStartdate > AfAEnde Then Return Nothing 'Abschreibung liegt vor dem relevanten Bewertungszeitraum.

        Dim oRd As New clDepricationRound
        If Start.HasValue Then
            ' Start and Basis must share a sign. A Start of zero passes both checks.
            If Start < 0 AndAlso Basis > 0 Then
                Throw New mimevel.common.Exceptions.MimevelException(_TF("Datenfehler bei Vertrag {0}: Die Vorzeichen für Start und Basis müssen identisch sein.", VertragsNr))
            End If
            If Start > 0 AndAlso Basis < 0 Then
                Throw New mimevel.common.Exceptions.MimevelException(_TF("Datenfehler bei Vertrag {0}: Die Vorzeichen für Start und Basis müssen identisch sein.", VertragsNr))
            End If
            oRd.RestWertVorher = Start.Value - AbschreibungSum
        Else
            oRd.RestWertVorher = Basis.Value - AbschreibungSum
        End If

        ' Nothing once the remaining value has reached or crossed zero: Basis 1000 with
        ' AbschreibungSum 1000 gives 0, so no round.
        If Basis < 0 Then
            If oRd.RestWertVorher >= 0 Then Return Nothing
        Else
            If oRd.RestWertVorher <= 0 Then Return Nothing
        End If

        Dim oBL As New clFondsCalcMassAction.clFondsCalcMassActionRunner.clBewertungsValue

        ' The generic Max skips null entries, and AfABeginn has a value here, so the start is the
        ' later of AfABeginn and dStartdate.
        oBL.StartDate = Aggregate d In {AfABeginn, dStartdate} Into Max(d)
        ' dEndDate must have a value; .Value throws otherwise.
        oBL.StopDate = dEndDate.Value

        If oBL.StartDate > oBL.StopDate Then Return Nothing ' Don't calc before start
        ' With AfAEnde empty the nullable comparison yields Nothing, which If treats as False, so
        ' the round has no end limit.
        If oBL.StartDate > AfAEnde Then Return Nothing ' Don't calc after end

        Dim decRestWertNow As Decimal
        ' Degressive rounds apply the rate to what is left; linear rounds apply it to the full
        ' Basis every time.
        If Degressiv Then
            decRestWertNow = oRd.RestWertVorher
        Else
            decRestWertNow = Basis.Value
        End If

        ' The record is booked with a positive sign for either sign of Basis, so the later rate
        ' and caps work on a positive amount.
        If Basis < 0 Then
            oBL.AddRecord(-decRestWertNow, oBL.StartDate.Value, False)
        Else
            oBL.AddRecord(decRestWertNow, oBL.StartDate.Value, False)
        End If
        If AfAEnde.HasValue Then
            If AfAEnde.Value <= oBL.StopDate Then
                ' An opposite record on the day after AfAEnde cancels the opening amount, so only
                ' days up to AfAEnde count when the end falls inside the period.
                oBL.AddRecord(If(Basis < 0, 1, -1) * decRestWertNow, AfAEnde.Value.AddDays(1), False)
            End If
        End If
        oBL.CalcZinsTage(oBL.StopDate, mdFondsCalc.enGewinnCalcMode.enMonthly, True)
        If Basis < 0 Then
            ' The annual percentage is applied per twelfth: a Value of 12000 with Prozent 5 gives
            ' 12000 × 0.01 × 5 / 12 = 50, negated here for a negative Basis.
            oRd.Abschreibung = -oBL.Value * 0.01D * Prozent.Value / 12
            ' For a negative Basis the cap compares the other way, so the amount never goes beyond
            ' the remaining value in either direction.
            If oRd.Abschreibung < oRd.RestWertVorher Then
                oRd.Abschreibung = oRd.RestWertVorher
            End If
        Else
            oRd.Abschreibung = oBL.Value * 0.01D * Prozent.Value / 12
            ' Remaining 30 against a computed 50 caps the amount at 30, leaving 0 afterwards.
            If oRd.Abschreibung > oRd.RestWertVorher Then
                oRd.Abschreibung = oRd.RestWertVorher
            End If
        End If
        oRd.RestWertNachher = oRd.RestWertVorher - oRd.Abschreibung

        Return oRd

    End Function

    ''' <summary>
    ''' FromXML already catches its own errors, so this handler only sees exceptions it lets
    ''' through. These are shown to the user, and a default definition is returned so callers always
    ''' get an object.
    ''' </summary>
    Public Shared Function GetDepreciationDefinition(strDepreciationDefinition As String) As clDepreciationDefinition
        Try
            Return clDepreciationDefinition.FromXML(strDepreciationDefinition)
        Catch ex As Exception
            ShowError(_T("", Nothing) & ex.Message)
            Return New clDepreciationDefinition
        End Try
    End Function

    ''' <summary>
    ''' Result of one CalcRound: RestWertNachher equals RestWertVorher minus Abschreibung.
    ''' </summary>
    Class clDepricationRound
        Public RestWertVorher As Decimal
        Public Abschreibung As Decimal
        Public RestWertNachher As Decimal
    End Class
    ''' <summary>
    ''' Serialized by XmlSerializer, so only public read/write properties are stored, and the
    ''' defaults below apply to elements absent from the XML.
    ''' </summary>
    Public Class clDepreciationDefinition

        ''' <summary>
        ''' Share of the depreciation value in the PAA
        ''' </summary>
        Public Property ShareOfBuilding As Decimal = 0

        ''' <summary>
        ''' What to take into consideration for the calculation (price, account balance)
        ''' </summary>
        Public Property ParameterType As enParameterTypes '0=account balance, 1=price

        ''' <summary>
        ''' Either take the value as kind or as balance to the calculation date
        ''' </summary>
        Public Property ValueType As enTypeOfValue '0: take from value kind, 1: take balance from account

        ''' <summary>
        ''' Account or value kind
        ''' </summary>
        Public Property Value As String = ""

        ''' <summary>
        ''' Method of anschaffungs- or-herstellungskosten
        ''' </summary>
        Public Property AcquisitionCostsType As enAcquisitionCostsType

        ''' <summary>
        ''' Either value kind or account
        ''' </summary>
        Public Property AcquisitionCostsValue As String = ""

        ''' <summary>
        ''' XmlSerializer needs this public parameterless constructor.
        ''' </summary>
        Public Sub New()
        End Sub
        Public Sub New(strShareOfTheBuilding As Decimal,
                       strParameterType As enParameterTypes,
                       strValueType As enTypeOfValue,
                       strValue As String,
                       oAcquisitionCostsType As enAcquisitionCostsType,
                       strAcquisitionCostsValue As String)
            ShareOfBuilding = strShareOfTheBuilding
            ParameterType = strParameterType
            ValueType = strValueType
            Value = strValue
            AcquisitionCostsType = oAcquisitionCostsType
            AcquisitionCostsValue = strAcquisitionCostsValue
        End Sub

        ''' <summary>
        ''' Returns the object based on the definition in the XML-string
        ''' </summary>
        ''' <param name="strXML">XML-string with the definition to be parsed.</param>
        Public Shared Function FromXML(strXML As String) As clDepreciationDefinition
            ' A blank string yields a definition with default values.
            If String.IsNullOrWhiteSpace(strXML) Then Return New clDepreciationDefinition
            Try
                ' The bytes use code page 1252, the encoding ToXML writes and declares, so the
                ' declaration and the bytes agree.
                Using memXML As MemoryStream = New MemoryStream(System.Text.Encoding.GetEncoding(1252).GetBytes(strXML))
                    Return CType(moSerializer.Deserialize(memXML), clDepreciationDefinition)
                End Using
            Catch ex As Exception
                ' Parse failures are only logged as a warning and give defaults, so callers cannot
                ' tell bad XML from empty input.
                LogWarning("DepreciationDefinition.FromXML", _T(""), ex.ToString)
                Return New clDepreciationDefinition
            End Try
        End Function

        ''' <summary>
        ''' Built once and shared, because constructing an XmlSerializer is costly. Shared
        ''' initializers run before the first use, so FromXML can use it despite the order of
        ''' declaration.
        ''' </summary>
        Private Shared ReadOnly moSerializer As New XmlSerializer(GetType(clDepreciationDefinition))
        ''' <summary>
        ''' Saves the settings as xml-string.
        ''' </summary>
        ''' <returns>XML as string</returns>
        Public Function ToXML() As String
            Dim oXWS As New XmlWriterSettings() With {
                .Encoding = System.Text.Encoding.GetEncoding(1252),
                .Indent = True
            }
            Using strWriter As MemoryStream = New MemoryStream
                Using xmlWriter As XmlWriter = XmlWriter.Create(strWriter, oXWS)
                    Dim myNamespaceSerializer As New Xml.Serialization.XmlSerializerNamespaces
                    ' Mapping the empty prefix to the empty namespace keeps the serializer from
                    ' adding xsi and xsd declarations.
                    myNamespaceSerializer.Add("", "")
                    moSerializer.Serialize(xmlWriter, Me, myNamespaceSerializer)
                End Using
                ' The XmlWriter has been disposed (and so flushed) by this point, so ToArray holds
                ' the full document. It is decoded with the same 1252 encoding that FromXML uses
                ' for re-encoding.
                Return oXWS.Encoding.GetString(strWriter.ToArray)
            End Using
        End Function

    End Class
End Class

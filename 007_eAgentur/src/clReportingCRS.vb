' Builds CRS account-report XML files from database rows, one per report part, and provides shared
' checks used while CRS data is entered. The constructor loads the header, the companies and every
' report part. Each part loads its accounts, and each account loads its persons, so the whole
' object tree exists before GetFilesAsync runs. GetFilesAsync walks the parts and fills a
' clElmaCRS request with contact, reporting-entity and institution data. It then checks accounts
' and persons, asks how to proceed on data or XSD errors, serialises the document and returns one
' clFileTransmission per part that is kept. DataBlock, Meldung, AncestorFile and PatchType are set
' in the constructor and read throughout.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq
Imports eAgentur.Meldewesen
Imports Microsoft.Extensions.Logging
Imports OutputPro.Core
Imports mimevel

''' <summary>
''' An instance made with the parameterless constructor leaves every field unset. GetFilesAsync
''' depends on the state that the loading constructor creates.
''' </summary>
Public Class clReportingCRS

    ''' <summary>
    ''' Built from the company row passed to the constructor. Konzern below stays Nothing when no
    ''' group row is passed, so any reader of it must check for Nothing.
    ''' </summary>
    Public Gesellschaft As clCorporation
    Public Konzern As clCorporation


    ''' <summary>
    ''' The report header supplies the period, test flag, file number, contact data and recipient
    ''' for every file generated from this instance.
    ''' </summary>
    Public Meldung As clCRS_AIFM
    ''' <summary>
    ''' Holds one entry per report row passed in, each carrying its own accounts. GetFilesAsync
    ''' yields at most one file per entry.
    ''' </summary>
    Public MeldungsTeile As clCRS_File()
    ''' <summary>
    ''' Holds the distinct product keys of the parts in first-seen order, so two parts on the same
    ''' product give a single entry.
    ''' </summary>
    Public Fonds As String()
    Public DataBlock As clDataBlock

    ''' <summary>
    ''' The earlier transmission that is being corrected or cancelled. When it is Nothing, parts are
    ''' sent as OECD1. When it is set, only the part whose key equals its MeldungsID gets a
    ''' correction request type, an OldMessageID and a ParentID.
    ''' </summary>
    Public AncestorFile As clFileTransmission

    ''' <summary>
    ''' The caller's submission type. Its numeric value selects the request type in GetFilesAsync
    ''' and is copied to each file; enNothing is replaced there by a new or test-new type.
    ''' </summary>
    Friend PatchType As mdReporting.enSubmissionType

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Order matters here. DataBlock is stored first because every clCorporation, clCRS_AIFM and
    ''' clCRS_File built below reads it. The delete confirmation runs before any part is loaded, so
    ''' cancelling it skips all part queries.
    ''' </summary>
    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oKonzern As clRowData, ByVal oGS As clRowData, ByVal oMeldungsKopf As clRowData, ByVal arrMeldungen As clRowData(), ByVal oStornoDatei As clFileTransmission, oPatchType As mdReporting.enSubmissionType)

        Me.DataBlock = oDataBlock

        If oKonzern IsNot Nothing Then Me.Konzern = New clCorporation(Me.DataBlock, oKonzern)
        Me.Gesellschaft = New clCorporation(Me.DataBlock, oGS)
        Me.Meldung = New clCRS_AIFM(Me.DataBlock, oMeldungsKopf)
        AncestorFile = oStornoDatei
        PatchType = oPatchType


        ' For both delete types the user must confirm a delete report covering all accounts. The
        ' button tagged 2000 aborts construction with clReportingAbortException, which callers
        ' have to expect.
        If PatchType.IsAnyOf(mdReporting.enSubmissionType.enDeleteReport, mdReporting.enSubmissionType.enTestDeleteReport) Then
            If mdTools.ShowInfo(Nothing, _T("Löschmeldung"), _T("Bei einer Löschmeldung wird aktuell eine Löschmeldung für alle Konten erstellt." & vbCrLf & "Soll die Löschmeldung wirklich erstellt werden?"), Nothing, Nothing, {_T("Ja") & "|1000", _T("Abbrechen") & "|2000"}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Question, False, -1, -1) = 2000 Then Throw New clReportingAbortException
        End If

        ' Passing Nothing as the last-creation date makes each clCRS_File load all of its accounts
        ' without showing the changed-accounts prompt. Inside clCRS_File the submission type is
        ' used only for dialog captions.
        Me.MeldungsTeile = (From m In arrMeldungen Select New clCRS_File(Me.DataBlock, m, Nothing, oPatchType)).ToArray

        Me.Fonds = (From m In MeldungsTeile Select m.Produkt).Distinct.ToArray

    End Sub


    ''' <summary>
    ''' Works bottom-up: children are handled before their parent, so a parent's descendant count
    ''' already reflects removed optional children. ToList copies the child list first, because
    ''' Remove would otherwise change the collection being enumerated. Example: an element with
    ''' Optional="true", no MinNodes and no text or children has 0 descendants; 0 &lt; 1, so it is
    ''' removed. If it has one child with text, its Value is not empty, so it stays and only loses
    ''' its attributes.
    ''' </summary>
    Private Sub StripOptionals(element As XElement)
        For Each el In element.Elements.ToList
            StripOptionals(el)
        Next

        If element.@Optional = "true" Then
            If element.Descendants.Count < mdTypes.MakeInt(mdTools.Coalesce(element.@MinNodes, "1")) AndAlso String.IsNullOrEmpty(element.Value) Then
                element.Remove()
            Else
                ' A kept element loses every attribute, not only Optional and MinNodes.
                Call element.RemoveAttributes()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Records an error for each empty element, visiting children before their parent.
    ''' Element.Value joins all descendant text, so a container counts as empty only when none of
    ''' its descendants has text. Element names are passed through GetReadableNodeNames for the
    ''' message.
    ''' </summary>
    Private Sub SetErrors(element As XElement, oErrors As List(Of clError))
        For Each el In element.Elements.ToList
            SetErrors(el, oErrors)
        Next

        ' Without an ancestor file, elements whose name ends in ReportingGroup are skipped. With
        ' one, names that merely contain ReportingGroup are skipped as well. Otherwise both
        ' branches add the same text with Error severity.
        If (Me.AncestorFile Is Nothing AndAlso String.IsNullOrEmpty(element.Value)) Then
            If Not element.Name.ToString.EndsWith("ReportingGroup") Then
                oErrors.Add(New clError() With {.Description = _TF("- {0} ist leer", GetReadableNodeNames(element.Name.ToString)), .Severity = LogLevel.Error, .AdditionalInfo = ""})
            End If
        ElseIf (Me.AncestorFile IsNot Nothing AndAlso String.IsNullOrEmpty(element.Value)) AndAlso Not element.Name.ToString.Contains("ReportingGroup") Then
            If Not element.Name.ToString.EndsWith("ReportingGroup") Then
                oErrors.Add(New clError() With {.Description = _TF("- {0} ist leer", GetReadableNodeNames(element.Name.ToString)), .Severity = LogLevel.Error, .AdditionalInfo = ""})
            End If
        End If
    End Sub

    ''' <summary>
    ''' The input is an XName string in the {namespace}local form. Only the first matching namespace
    ''' out of the three listed is removed. A name in another namespace, or in none, is returned
    ''' unchanged and without a label. Example: {urn:oecd:ties:crs:v2}Name becomes Name, then "Name
    ''' (Organisationsname eines Kontos)".
    ''' </summary>
    Friend Shared Function GetReadableNodeNames(strName As String) As String
        If strName.Contains("{urn:oecd:ties:crs:v2}") Then
            strName = strName.Replace("{urn:oecd:ties:crs:v2}", "")

        ElseIf strName.Contains("{urn:oecd:ties:commontypesfatcacrs:v2}") Then
            strName = strName.Replace("{urn:oecd:ties:commontypesfatcacrs:v2}", "")

        ElseIf strName.Contains("{urn:oecd:ties:stffatcatypes:v2}") Then
            strName = strName.Replace("{urn:oecd:ties:stffatcatypes:v2}", "")
        Else
            Return strName
        End If

        ' Only six local names receive a German explanation. Other stripped names are returned
        ' bare; for example, TIN stays TIN.
        Select Case (strName)
            Case "IN"
                strName = "IN (Entity Identification Number, Steuernummer)"
            Case "AcctHolderType"
                strName = "AcctHolderType (Typ Organisation, z. B. CRS101)"
            Case "LastName"
                strName = "LastName (Nachname einer nat. Person)"
            Case "AddressFree"
                strName = "AddressFree (Anschrift 1)"
            Case "Name"
                strName = "Name (Organisationsname eines Kontos)"
            Case "CountryCode"
                strName = "CountryCode (Länderkürzel Addressland eines Kontos)"

        End Select
        Return strName

    End Function

    ''' <summary>
    ''' Returns True only when every comma-separated code in strTaxCountry is the key of a row
    ''' returned by the LD query, which filters field 08805 against strPeriode with an equal-or-less
    ''' comparison. Each matching key removes only one occurrence, so FR,FR leaves one FR behind and
    ''' gives False. Codes are not trimmed: "DE, FR" keeps " FR" with its leading space, and that
    ''' matches no key.
    ''' </summary>
    Public Shared Function CheckCRSCountry(DataBlock As clDataBlock, strTaxCountry As String, strPeriode As String) As Boolean
        Dim oSQL As New clSQLQueryNew(enSqlFlags.None)

        oSQL.Fields.Add("08000")
        oSQL.From.Table = xtbl.LD.Table
        oSQL.Where.AddSimplePart("08805", Nothing, mdPublicEnums.enClause_Operator.Modifier_NOT)
        oSQL.Where.AddSimplePart("08805", strPeriode, mdPublicEnums.enClause_Operator.Clause_EqualorLess)

        ' The list is a mutable copy so that found codes can be removed. Whatever remains
        ' afterwards are codes the query did not return.
        Dim arrSplittedCountries = strTaxCountry.Split(",").ToList

        For Each oLandRow In oSQL.GetRowDataList(DataBlock)
            If arrSplittedCountries.Contains(oLandRow.Key) Then
                arrSplittedCountries.Remove(oLandRow.Key)
            End If
        Next

        If arrSplittedCountries.Count > 0 Then Return False


        Return True
    End Function

    ''' <summary>
    ''' Returns True at once when the holder row's tax country (Q6003) differs from
    ''' strProductCountry. When they are equal, only a holder whose Q6007 is CRS101 can still pass.
    ''' For that case, the first MS row with the same Q66Q4 and Q6001 False is read, and the result
    ''' is True when its tax country differs from the holder's. A missing row gives False, and so
    ''' does any other Q6007 value.
    ''' </summary>
    Public Shared Function CheckTaxCountryEqualToProductCountry(DataBlock As clDataBlock, rdMSHolder As clRowData, strProductCountry As String) As Boolean

        If rdMSHolder.FieldData("Q6003").ValueString = strProductCountry Then
            If rdMSHolder.FieldData("Q6007").ValueString = "CRS101" Then
                Dim oSQL As New clSQLQueryNew(xtbl.MS.Table)

                oSQL.Where.AddSimplePart("Q66Q4", rdMSHolder.FieldData("Q66Q4").ValueString)
                oSQL.Where.AddSimplePart("Q6001", False)

                Dim rd As clRowData = oSQL.GetFirstRowData(DataBlock)

                If rd Is Nothing Then
                    Return False
                End If

                Return rd.FieldData("Q6003").ValueString <> rdMSHolder.FieldData("Q6003").ValueString
            End If
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Guides the user on a row using the self-certification date B0851, the CRS status B0857 and
    ''' the classification B0853, quoting B0808 as AD_Land. When B0891 is zero, it may offer to set
    ''' B0857 and writes it only on a 1000 answer. Otherwise it only shows hints and never changes
    ''' the row. Each path shows at most one dialog.
    ''' </summary>
    Public Shared Sub CheckReportingObligationCRS(oRow As clRowData)
        If oRow.FieldData("B0891").ValueInteger = 0 Then
            Dim strLabel As String = "Speichen der Adressdaten"
            ' Status 3 is the value offered as "Meldepflicht aufgrund fehlender Selbstauskunft".
            ' The contradiction check below compares B0857 against the same value.
            Dim intMeldepflichtLand = 3
            ' Only an empty status leads to a prompt. With no date, status 3 is offered; with a
            ' date present, status 1 ("Meldepflicht gemäß Selbstauskunft") is offered.
            If oRow.FieldData("B0857").ValueIntegerNullable Is Nothing Then
                If oRow.FieldData("B0851").ValueDateNullable Is Nothing Then
                    If mdTools.ShowInfo(Nothing, _T(strLabel), _TF("Es wurden Informationen erfasst (AD_Land = ""{0}""), die eine CRS-Meldepflicht vermuten lassen.{1}{2}Zudem wurde kein Datum bei ""Selbstauskunft"" erfasst. Soll der Status ""Meldepflicht aufgrund fehlender Selbstauskunft"" gesetzt werden?", oRow.FieldData("B0808").ValueString, vbCrLf, vbCrLf),
                 Nothing, Nothing, {_T("Ja"), _T("Nein")}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Question, False) = 1000 Then
                        oRow.SetFieldData("B0857", intMeldepflichtLand)
                    End If
                Else
                    If mdTools.ShowInfo(Nothing, _T(strLabel), _TF("Es wurden Informationen erfasst (AD_Land = ""{0}""), die eine CRS-Meldepflicht vermuten lassen.{1}{2}Zudem wurde ein Datum bei ""Selbstauskunft"" eingetragen, aber kein Wert bei ""Status CRS"" erfasst. Soll der Status ""Meldepflicht gemäß Selbstauskunft"" gesetzt werden?", oRow.FieldData("B0808").ValueString, vbCrLf, vbCrLf),
                 Nothing, Nothing, {_T("Ja"), _T("Nein")}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Question, False) = 1000 Then
                        oRow.SetFieldData("B0857", 1)
                    End If
                End If
                Exit Sub
            ElseIf Not oRow.FieldData("B0851").ValueDateNullable Is Nothing AndAlso
                oRow.FieldData("B0857").ValueInteger = intMeldepflichtLand Then
                ' Reached only when a status is already set. A self-certification date together
                ' with status 3 contradicts itself, so the user is told to correct the entries and
                ' nothing is written.
                mdTools.ShowHint(_T("Es wurden widersprüchliche Informationen erfasst (Datum bei ""Selbstauskunft"" vorhanden, ""Meldepflicht wg. fehlender Selbstauskunft"" gesetzt). Bitte korrigieren Sie die Eingaben."))
                Exit Sub
            End If
        Else
            ' With B0891 non-zero, a row that has a date and a status but no classification gets
            ' the specific classification hint and returns. This keeps the general hint below from
            ' appearing as well.
            If Not oRow.FieldData("B0851").ValueDateNullable Is Nothing AndAlso
                Not oRow.FieldData("B0857").ValueIntegerNullable Is Nothing Then
                If oRow.FieldData("B0853").ValueIntegerNullable Is Nothing Then
                    mdTools.ShowHint(_TF("Es wurden Informationen erfasst (AD_Land = ""{0}""), die eine CRS-Meldepflicht vermuten lassen.{1}{2}Zudem wurde keine ""Klassifizierung"" erfasst, die für eine CRS-Meldung jedoch erforderlich ist. Bitte erfassen Sie die notwendige Angabe.", oRow.FieldData("B0808").ValueString, vbCrLf, vbCrLf))
                    Exit Sub
                End If
            End If
            ' Shows the general hint when date, status or classification is still missing. A row
            ' with all three set passes silently.
            If oRow.FieldData("B0851").ValueDateNullable Is Nothing OrElse
                oRow.FieldData("B0857").ValueIntegerNullable Is Nothing OrElse
                oRow.FieldData("B0853").ValueIntegerNullable Is Nothing Then
                mdTools.ShowHint(_TF("Es wurden Informationen erfasst (AD_Land = ""{0}""), die eine CRS-Meldepflicht vermuten lassen.{1}{2}Zudem wurden keine Werte bei ""Selbstauskunft"", ""Status CRS"" oder ""Klassifizierung"" erfasst, die für eine CRS-Meldung jedoch erforderlich sind. Bitte erfassen Sie die notwendigen Angaben", oRow.FieldData("B0808").ValueString, vbCrLf, vbCrLf))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when bAccount is True and the list holds exactly one non-empty entry equal
    ''' to DE. Empty entries from stray commas are dropped, so "DE," passes, while "DE,DE" (two
    ''' entries) and "DE,FR" fail. Contains compares whole entries, not substrings.
    ''' </summary>
    Public Shared Function CheckAccountUndocumented(bAccount As Boolean, strTaxCountry As String) As Boolean
        Dim arrCountries = strTaxCountry.Split({","}, StringSplitOptions.RemoveEmptyEntries)
        If arrCountries.Length = 1 AndAlso arrCountries.Contains("DE") Then
            Return bAccount
        End If
        Return False

    End Function
    ''' <summary>
    ''' Returns True when the flag is set and the balance, converted by MakeDecimal, is exactly 0.
    ''' GetFilesAsync calls it only for closed accounts, so False there means a non-zero balance.
    ''' </summary>
    Public Shared Function CheckAccountClosed(bAccount As Boolean, decBalance As Decimal?) As Boolean

        Return bAccount AndAlso mdTypes.MakeDecimal(decBalance) = 0

    End Function

    ''' <summary>
    ''' Concatenates TEST_ (test reports only), crs_, the period with every M removed, an
    ''' underscore, the file number padded to three digits, and .xml. Example: file number 7 gives
    ''' _007.xml, while 1234 keeps all four digits.
    ''' </summary>
    Public Function GetFilename() As String

        Return If(Me.Meldung.LieferungTestMeldung, "TEST_", "") & "crs_" & Me.Meldung.LieferungPeriode.Replace("M", "") & "_" & Me.Meldung.LieferungDateiNummer.ToString("000") & ".xml"
    End Function

    ''' <summary>
    ''' Returns Nothing when there is neither a value nor a non-empty default; LINQ to XML skips
    ''' Nothing content, so that result adds no element to a parent. A present value always wins
    ''' over the default. The outer XElement constructor copies the inner element, and Boolean
    ''' content is written as lowercase true or false.
    ''' </summary>
    Friend Shared Function ElementOrNothing(keyword As String, value As Boolean?, Optional defaultvalue As String = "") As XElement
        If Not value.HasValue AndAlso defaultvalue = "" Then
            Return Nothing
        ElseIf value.HasValue Then
            Return New XElement(New XElement(keyword, value.Value))
        Else
            Return New XElement(New XElement(keyword, defaultvalue))
        End If
    End Function

    ''' <summary>
    ''' Amounts follow the same rule. LINQ to XML writes the decimal in its own invariant form, not
    ''' in a culture-specific format.
    ''' </summary>
    Friend Shared Function ElementOrNothing(keyword As String, value As Decimal?, Optional defaultvalue As String = "") As XElement
        If Not value.HasValue AndAlso defaultvalue = "" Then
            Return Nothing
        ElseIf value.HasValue Then
            Return New XElement(New XElement(keyword, value.Value))
        Else
            Return New XElement(New XElement(keyword, defaultvalue))
        End If
    End Function

    ''' <summary>
    ''' Dates are formatted explicitly as yyyy-MM-dd, so any time part is dropped. The default text
    ''' is used verbatim.
    ''' </summary>
    Friend Shared Function ElementOrNothing(keyword As String, value As Date?, Optional defaultvalue As String = "") As XElement
        If Not value.HasValue AndAlso defaultvalue = "" Then
            Return Nothing
        ElseIf value.HasValue Then
            Return New XElement(New XElement(keyword, value.Value.ToString("yyyy-MM-dd")))
        Else
            Return New XElement(New XElement(keyword, defaultvalue))
        End If
    End Function

    Friend Shared Function ElementOrNothing(keyword As String, value As Integer?, Optional defaultvalue As String = "") As XElement
        If Not value.HasValue AndAlso defaultvalue = "" Then
            Return Nothing
        ElseIf value.HasValue Then
            Return New XElement(New XElement(keyword, value.Value))
        Else
            Return New XElement(New XElement(keyword, defaultvalue))
        End If
    End Function

    ''' <summary>
    ''' For strings, both Nothing and empty count as missing, so an empty value with a default
    ''' yields the default text.
    ''' </summary>
    Friend Shared Function ElementOrNothing(keyword As String, value As String, Optional defaultvalue As String = "") As XElement
        If String.IsNullOrEmpty(value) AndAlso defaultvalue = "" Then
            Return Nothing
        ElseIf Not String.IsNullOrEmpty(value) Then
            Return New XElement(New XElement(keyword, value))
        Else
            Return New XElement(New XElement(keyword, defaultvalue))
        End If
    End Function

    ''' <summary>
    ''' The header row comes from table Q3, and each property's FieldID attribute names the column
    ''' it belongs to.
    ''' </summary>
    <TableID("Q3")>
    Public Class clCRS_AIFM : Inherits clRowObjectsBase

        Public Sub New()
        End Sub

        Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(DataBlock, oRow)
        End Sub
        <FieldID("Q3801")>
        Public Property LieferungKommentar As String
        <FieldID("Q3903")>
        Public Property LieferungErstelltAm As Date
        <FieldID("Q3802")>
        Public Property LieferungTestMeldung As Boolean
        <FieldID("Q3800")>
        Public Property LieferungPeriode As String
        ''' <summary>
        ''' Computed on every read from LieferungPeriode with offset 0; no value is cached.
        ''' </summary>
        Public ReadOnly Property LieferungZeitraum As clCalcTerms
            Get
                Return New clCalcTerms(LieferungPeriode, 0)
            End Get
        End Property
        <FieldID("Q3803")>
        Public Property LieferungDateiNummer As Integer
        <FieldID("Q3811")>
        Public Property InstKontaktAnrede As String
        <FieldID("Q3812")>
        Public Property InstKontaktVorname As String
        <FieldID("Q3806")>
        Public Property InstKontaktName As String
        <FieldID("Q3807")>
        Public Property InstKontaktTel As String
        <FieldID("Q3809")>
        Public Property InstKontaktTelefax As String
        <FieldID("Q3808")>
        Public Property InstKontaktMail As String
        <FieldID("Q3805")>
        Public Property InstKontaktExtranetID As String
        <FieldID("Q3810")>
        Public Property InstKontaktAbteilung As String
        <FieldID("Q362A")>
        Public Property Gesellschaft As String
        <FieldID("Q3815")>
        Public Property Empfaenger As String

        ''' <summary>
        ''' Only the creation time gets a default, taken from the local clock.
        ''' </summary>
        Public Overrides Sub SetDefaults()
            Me.LieferungErstelltAm = Date.Now
        End Sub
    End Class

    ''' <summary>
    ''' A single report part from table Q0, tied to the product in Q0500, which owns the accounts
    ''' loaded in its constructor.
    ''' </summary>
    <TableID("Q0")>
    Public Class clCRS_File : Inherits clRowObjectsBase

        ''' <summary>
        ''' The fund for this part's product. GetFilesAsync reads the institution address, owner,
        ''' tax number and product name from it.
        ''' </summary>
        Public oFonds As clFonds

        Public Details As New List(Of clCRS_Account)
        <FieldID("Q0501")>
        Public Property MeldungTyp As String
        <FieldID("Q06P0")>
        Public Property PlanID As String
        <FieldID("Q0813")>
        Public Property Erstmeldung As Boolean
        <FieldID("Q0500")>
        Public Property Produkt As String
        <FieldID("Q0213")>
        Public Property NilReport As Boolean
        <FieldID("Q06Q3")>
        Public Property MeldungsKopfID As String

        Public Sub New()
        End Sub
        ''' <summary>
        ''' When dLastCreate is set, two counts are taken first. One counts all accounts of this
        ''' report for the default owner; the other counts only those whose Q4907 or Q6907 is later
        ''' than dLastCreate. The two counts decide which prompt appears. Without a date both counts
        ''' stay -1 and no prompt is shown.
        ''' </summary>
        Public Sub New(DataBlock As clDataBlock, oRow As clRowData, dLastCreate As Date?, FileType As mdReporting.enSubmissionType)
            MyBase.New(DataBlock, oRow)

            oFonds = New clFonds(DataBlock, oRow.FieldData("Q0500").ValueString)

            Dim lngCount As Integer = -1
            Dim lngCount2 As Integer = -1


            If dLastCreate.HasValue Then
                Dim oSQL = New clSQLQueryNew(xtbl.MD.Table)

                oSQL.Fields.Add(New clSQLQueryNew.clGroupFunctionField("Q4000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
                oSQL.From.AddTable(xtbl.MS.Table, mdPublicEnums.JOIN_TYPE.LEFT_JOIN)
                oSQL.Where.AddSimplePart("Q46Q0", Me.Key)
                oSQL.Where.AddSimplePart("Q4999", xtbl.MD.Table.DefaultOwner)
                lngCount = DataBlock.GetDataEngine.GetIntFromQuery(oSQL, False)


                ' The time filter is added only after the first count, because the same query
                ' object is reused for the changed-accounts count.
                Dim fv As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)
                Call fv.AddSimplePart("Q4907", dLastCreate.Value, mdPublicEnums.enClause_Operator.Clause_GreaterThan)
                Call fv.AddSimplePart("Q6907", dLastCreate.Value, mdPublicEnums.enClause_Operator.Clause_GreaterThan)

                oSQL.Where.Parts.Add(fv)
                lngCount2 = DataBlock.GetDataEngine.GetIntFromQuery(oSQL, False)

            End If


            ' The main load joins MD with MS and sorts by both key fields, so each account arrives
            ' with its persons grouped for the hierarchical list.
            Using oSQL As New clSQLQueryNew(enSqlFlags.None)

                oSQL.Fields.AddRange(xtbl.MD.Table.Fields)
                oSQL.From.AddTable(xtbl.MS.Table, mdPublicEnums.JOIN_TYPE.LEFT_JOIN)
                oSQL.Fields.AddRange(xtbl.MS.Table.Fields)

                oSQL.Where.AddSimplePart("Q46Q0", Me.Key)
                oSQL.Where.AddSimplePart("Q4999", xtbl.MD.Table.DefaultOwner)

                oSQL.Sort.Add(xtbl.MD.Table.KeyField.FieldID)
                oSQL.Sort.Add(xtbl.MS.Table.KeyField.FieldID)
                ' Result starts at 1000, meaning all accounts. Example: 10 accounts with 3 changed
                ' gives lngCount 10 and lngCount2 3, which shows the three-way prompt. 10 with 0
                ' changed shows the yes/cancel prompt, and 10 with 10 shows nothing and loads
                ' everything. An answer of 9000 throws clReportingAbortException and stops the
                ' whole report.
                If dLastCreate.HasValue Then
                    Dim Result As Integer
                    Result = 1000
                    If lngCount2 = 0 AndAlso lngCount > 0 Then
                        Result = mdTools.ShowInfo(Nothing, _TF("{0}", mdTools.GetDescription(FileType)), _TF("Seit der letzten Meldungserstellung wurden keine zu meldenden Konten angepasst." & vbCrLf & "Soll die {0} mit den gleichen Daten erstellt werden?", mdTools.GetDescription(FileType)), Nothing, Nothing, {_T("Ja") & "|1000", _T("Abbrechen") & "|9000"}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Question, False)
                        If Result = 9000 Then Throw New clReportingAbortException
                    ElseIf lngCount > lngCount2 Then
                        Result = mdTools.ShowInfo(Nothing, _TF("{0}", mdTools.GetDescription(FileType)), _TF("Seit der letzten Meldungserstellung wurden {0} von {1} zu meldenden Konten angepasst." & vbCrLf & "Sollen alle Konten oder nur die geänderten Konten in der {2} enthalten sein?", lngCount2, lngCount, mdTools.GetDescription(FileType)), Nothing, Nothing, {_T("Alle Konten") & "|1000", _T("Nur geänderte Konten") & "|2000", _T("Abbrechen") & "|9000"}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Question, False)
                        If Result = 9000 Then Throw New clReportingAbortException
                    End If

                    ' Only answer 2000, "Nur geänderte Konten", narrows the load to accounts
                    ' changed since the last creation.
                    If Result = 2000 Then
                        Dim fv As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)
                        Call fv.AddSimplePart("Q4907", dLastCreate.Value, mdPublicEnums.enClause_Operator.Clause_GreaterThan)
                        Call fv.AddSimplePart("Q6907", dLastCreate.Value, mdPublicEnums.enClause_Operator.Clause_GreaterThan)

                        oSQL.Where.Parts.Add(fv)
                    End If
                End If

                ' Each top-level row becomes a clCRS_Account, whose constructor turns the row's
                ' SubRows into person objects.
                For Each RowDetail As clRowData In oSQL.GetHierarchicalRowDataList(DataBlock)
                    Me.Details.Add(New clCRS_Account(DataBlock, RowDetail))
                Next
            End Using

        End Sub

        ''' <summary>
        ''' Filters Details by Group lazily, so changes made to Details before enumeration are
        ''' included.
        ''' </summary>
        Friend Function GetDetails(strGroup As String) As IEnumerable(Of clCRS_Account)
            Return Me.Details.Where(Function(Detail) Detail.Group = strGroup)
        End Function

        ''' <summary>
        ''' Fills keys 1 to nMinCount. Each key gets the first account of the group, or a new empty
        ''' account on DataBlock when the group has none. An nMinCount of 0 or less returns an empty
        ''' dictionary.
        ''' </summary>
        Friend Function GetDetails(strGroup As String, nMinCount As Integer) As Dictionary(Of Integer, clCRS_Account)
            Dim sdRet As New Dictionary(Of Integer, clCRS_Account)
            For i = 1 To nMinCount
                Dim ofFU As clCRS_Account = Me.Details.Where(Function(Detail) Detail.Group = strGroup).FirstOrDefault
                If (ofFU Is Nothing) Then
                    ofFU = New clCRS_Account(Me.DataBlock)
                End If
                sdRet.Add(i, ofFU)
            Next
            Return sdRet
        End Function
    End Class

    ''' <summary>
    ''' An account row from table Q4. Details holds its persons and is filled only by the row-based
    ''' constructor; the DataBlock-only constructor yields an account without persons.
    ''' </summary>
    <TableID("Q4")>
    Public Class clCRS_Account : Inherits clRowObjectsBase

        Public Details As New List(Of clCRS_AccountPersons)

        Public Sub New()
        End Sub

        Public Sub New(oDataBlock As clDataBlock)
            MyBase.New(oDataBlock)
        End Sub

        Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(DataBlock, oRow)

            For Each RowDetail As clRowData In oRow.SubRows
                Me.Details.Add(New clCRS_AccountPersons(DataBlock, RowDetail))
            Next
        End Sub
        <FieldID("Q4800")>
        Public Property Group As String
        <FieldID("Q46Q0")>
        Public Property MeldungID As String
        <FieldID("Q4113")>
        Public Property OldKey As String
        <FieldID("Q4114")>
        Public Property AccountNo As String
        <FieldID("Q4115")>
        Public Property AccountUndocumented As Boolean
        <FieldID("Q4116")>
        Public Property AccountClosed As Boolean
        <FieldID("Q4117")>
        Public Property AccountDormant As Boolean
        ''' <summary>
        ''' Amounts are nullable. GetFilesAsync converts the balance with MakeDecimal but passes the
        ''' four payment amounts on unchanged.
        ''' </summary>
        <FieldID("Q4118")>
        Public Property AccountBalance As Decimal?
        <FieldID("Q4119")>
        Public Property AccountCurrency As String
        <FieldID("Q4120")>
        Public Property AccountDividend As Decimal?
        <FieldID("Q4121")>
        Public Property AccountInterest As Decimal?
        <FieldID("Q4122")>
        Public Property AccountOther As Decimal?
        <FieldID("Q4123")>
        Public Property AccountRedemption As Decimal?
    End Class

    ''' <summary>
    ''' A person linked to an account. TaxCountry may hold several comma-separated codes, which the
    ''' country checks split apart.
    ''' </summary>
    <TableID("Q6")>
    Public Class clCRS_AccountPersons : Inherits clRowObjectsBase

        Public Sub New()
        End Sub
        Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(DataBlock, oRow)
        End Sub
        <FieldID("Q6001")>
        Public Property IsHolder As Boolean
        <FieldID("Q6002")>
        Public Property TaxNo As String
        <FieldID("Q6003")>
        Public Property TaxCountry As String
        <FieldID("Q6004")>
        Public Property FirstName As String
        <FieldID("Q6005")>
        Public Property LastName As String
        <FieldID("Q6006")>
        Public Property IsNaturalPerson As Boolean
        <FieldID("Q6007")>
        Public Property OrganisationHolderType As String
        <FieldID("Q6008")>
        Public Property CompanyName As String
        <FieldID("Q6009")>
        Public Property ControllingType As String
        <FieldID("Q6010")>
        Public Property AddressCountry As String
        <FieldID("Q6011")>
        Public Property AddressLine1 As String
        <FieldID("Q6012")>
        Public Property AddressLine2 As String
        <FieldID("Q6013")>
        Public Property BirthDay As Date?
        <FieldID("Q6014")>
        Public Property BirthCity As String
    End Class

    ''' <summary>
    ''' Returns at most one clFileTransmission per report part, in part order. A part is skipped
    ''' when its correction type is unmapped, when it has no accounts and another recipient is set,
    ''' or when the user declines at an error prompt. Other answers return the files gathered so far
    ''' and end the loop. Without oProgress modal dialogs are used; with it, questions go through
    ''' ShowUserActionAsync.
    ''' </summary>
    Public Async Function GetFilesAsync(Optional oProgress As clProgressCallback = Nothing) As Task(Of List(Of clFileTransmission))
        Dim oFiles As New List(Of clFileTransmission)
        ' arrErrors is cleared on each XSD failure, but arrSoftErrors accumulates across parts. A
        ' later XSD prompt therefore also lists the messages of earlier parts.
        Dim arrErrors As New List(Of clError)
        Dim arrSoftErrors As New List(Of String)


        For Each RowFile In MeldungsTeile
            Dim oFile As New clFileTransmission(Me.DataBlock)
            ' The file key comes from the table's counter, and the owner is taken from the part.
            oFile.Key = oFile.Table.GetCounterValue(Me.DataBlock)
            oFile.Owner = RowFile.Owner

            Dim rdKopf As clRowData
            rdKopf = DataBlock.QueryRow(New clRowIdentifier(RowFile.MeldungsKopfID, xtbl.MK.Table))
            Dim dtaConfig As clKiStAMManager.clElmaAccountConfiguration

            ' Credentials come from the configuration for the header's company (Q362A). When that
            ' field is empty, Nothing is passed instead of a row identifier.
            dtaConfig = clKiStAMManager.clElmaAccountConfiguration.GetConfiguration(If(rdKopf.FieldData("Q362A").Empty, Nothing, New clRowIdentifier(rdKopf.FieldData("Q362A").ValueString, xtbl.GS.Table)))

            Dim oElmaCRS = New clElmaCRS(Me.Meldung.LieferungTestMeldung,
                        dtaConfig.KiStAvDL_AccountID,
                        dtaConfig.KiStAvDL_BZStNr,
                        dtaConfig.KiStAvDL_CertPemFileBytes,
                        dtaConfig.KiStAvDL_PemFilePassword,
                        dtaConfig.KiStAvDL_UseTestSystem,
                        dtaConfig.KiStAvDL_Elma5UseElsterLogin,
                        Me.Meldung.Empfaenger,
                        clKiStAMManager.GetSock5Config(),
                        mdTools.IsDebugFlagTrue("USE_ELMA_XML_REPORTING_HEADERS", False))

            oElmaCRS.ContactSalutation = Me.Meldung.InstKontaktAnrede                ' Kontaktdetails der sendenden Person
            oElmaCRS.ContactForeName = Me.Meldung.InstKontaktVorname                 ' Kontaktdetails der sendenden Person
            oElmaCRS.ContactLastName = Me.Meldung.InstKontaktName               ' Kontaktdetails der sendenden Person
            oElmaCRS.ContactTel = Me.Meldung.InstKontaktTel                  ' Kontaktdetails der sendenden Person
            oElmaCRS.ContactTelefax = Me.Meldung.InstKontaktTelefax               ' Kontaktdetails der sendenden Person
            oElmaCRS.ContactMail = Me.Meldung.InstKontaktMail                       ' Kontaktdetails der sendenden Person
            oElmaCRS.ContactKontaktAbteilung = Me.Meldung.InstKontaktAbteilung                       ' Kontaktdetails der sendenden Person
            oElmaCRS.Period = Me.Meldung.LieferungPeriode                                          ' Meldezeitraum
            oElmaCRS.MeldungLand = "DE"
            ' Liefernder der Institution (An sich die Gesellschaft aus dem Meldungskopf)

            Dim objLU As clCorporation
            ' The reporting entity is built from the header's Gesellschaft key, not from this
            ' class's Gesellschaft field. Its address fills MeldungTaxNo and the MeldeStelle
            ' fields.
            objLU = New clCorporation(Me.DataBlock, Me.Meldung.Gesellschaft)

            oElmaCRS.MeldungTaxNo = objLU.Address.SteuerNr                        ' Steuernummer des Meldenden Rechts

            oElmaCRS.MeldeStelleLand = objLU.Address.Land                          ' Land der Meldestelle des meldenden Unternehmens
            oElmaCRS.MeldeStelleStrasse = objLU.Address.Strasse                    ' Strasse der Meldestelle des meldenden Unternehmens
            oElmaCRS.MeldeStellePLZ = objLU.Address.PLZ                        ' PLZ der Meldestelle des meldenden Unternehmens
            oElmaCRS.MeldeStelleOrt = objLU.Address.Wohnort                       ' Ort der Meldestelle des meldenden Unternehmens
            oElmaCRS.MeldeStelleName = objLU.Address.Firma                     ' Name der Meldestelle des meldenden Unternehmens

            ' Institution data comes from the part's fund, so parts on different products can
            ' carry different institution addresses in one run.
            oElmaCRS.InstitutAdresse = RowFile.oFonds.GetAddress.Strasse & vbCrLf & RowFile.oFonds.GetAddress.PLZ & " " & RowFile.oFonds.GetAddress.Wohnort                    ' Anschrift der meldenden Institution (Context.AccountReportingGroup)
            oElmaCRS.Owner = RowFile.oFonds.Owner
            oElmaCRS.InstitutOrt = RowFile.oFonds.GetAddress.Wohnort                  ' Adressort (OwnerInstitution.Address/CityString).
            oElmaCRS.InstitutStrasse = RowFile.oFonds.GetAddress.Strasse              ' Straße (OwnerInstitution.Address/StreetName und OwnerInstitution.Address/BuildingIdentifier).
            oElmaCRS.InstitutPLZ = RowFile.oFonds.GetAddress.PLZ                      ' Postleitzahl (OwnerInstitution.Address/PostCode).
            oElmaCRS.InstitutLand = RowFile.oFonds.GetAddress.Land                    ' Mitgliedstaat der Adresse (OwnerInstitution.Address/@CountryCode).
            oElmaCRS.InstitutName = RowFile.oFonds.GetAddress.Firma                  ' Name der meldenden Institution (Context.AccountReportingGroup)

            Dim strName As String = ""
            Dim EndungsNummer As String = ""
            Dim strPersonalOrBusinessIdentificationNumber As String = ""

            ' For CRS_LU the fund's tax number is split at its slash. Example: 12345/001 gives
            ' InstitutTaxNo 12345, extension 001 and RFI_Identifier 12345001. Without a slash the
            ' extension stays empty and the identifier equals the tax number. The reporting
            ' entity's tax number with slashes removed becomes strName, which is reused in the
            ' file name.
            If Me.Meldung.Empfaenger = "CRS_LU" Then
                Dim strInstitutTaxNo As String = RowFile.oFonds.GetAddress.SteuerNr

                If strInstitutTaxNo.Contains("/") Then
                    EndungsNummer = strInstitutTaxNo.Split("/")(1)
                    strInstitutTaxNo = strInstitutTaxNo.Split("/")(0)
                End If

                strName = objLU.Address.SteuerNr.Replace("/", "")

                strPersonalOrBusinessIdentificationNumber = strInstitutTaxNo & EndungsNummer

                oElmaCRS.PersonalIdentificationNumberDepositor = strName
                oElmaCRS.InstitutTaxNo = strInstitutTaxNo
                oElmaCRS.RFI_Identifier = strPersonalOrBusinessIdentificationNumber
                oElmaCRS.InstitutTaxNoExtension = EndungsNummer

                oElmaCRS.MeldungLand = "LU"
            Else
                oElmaCRS.InstitutTaxNo = RowFile.oFonds.GetAddress.SteuerNr
            End If

            ' MessageID is DMSBarcodeKey in upper case, passed through StripChar with the
            ' alphanumeric set and cut to its first 14 characters. OldMessageID is derived the
            ' same way from the ancestor file.
            oElmaCRS.MessageID = mdToolsPrivate.Left(clStrUtil.StripChar(oFile.DMSBarcodeKey.ToUpper, "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"), 14)
            ' A part without accounts always gets OECD1. A part matching the ancestor's MeldungsID
            ' maps PatchType 50 or 1050 to OECD2, 100 or 1100 to OECD0, and 150 or 1150 to OECD3.
            ' Without an ancestor the type is OECD1. A part that does not match an existing
            ' ancestor gets no request type here.
            If RowFile.Details.Count = 0 Then
                oElmaCRS.RequestType = "OECD1"                                             ' PatchType der Meldung

            ElseIf Me.AncestorFile IsNot Nothing AndAlso (Me.AncestorFile.MeldungsID = RowFile.Key) Then

                Dim _SubmissionType As String = ""

                If Me.PatchType = 50 OrElse
                        Me.PatchType = 1050 Then
                    _SubmissionType = "2"
                End If
                If Me.PatchType = 100 OrElse
                    Me.PatchType = 1100 Then
                    _SubmissionType = "0"
                End If
                If Me.PatchType = 150 OrElse
                    Me.PatchType = 1150 Then
                    _SubmissionType = "3"
                End If

                ' Any other PatchType on the matching part shows an error and skips only this
                ' part.
                If mdTools.IsEmpty(_SubmissionType) Then
                    mdTools.ShowError(_T("Es konnte kein Typ für eine Änderung festgestellt werden"))
                    Continue For
                End If

                oElmaCRS.RequestType = "OECD" & _SubmissionType
                oElmaCRS.OldMessageID = mdToolsPrivate.Left(clStrUtil.StripChar(Me.AncestorFile.DMSBarcodeKey.ToUpper, "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"), 14)
                ' ParentID links the new file to the transmission it replaces.
                oFile.ParentID = Me.AncestorFile.Key
            ElseIf Me.AncestorFile Is Nothing Then
                oElmaCRS.RequestType = "OECD1"                                        ' PatchType der Meldung
            End If

            ' Parts without accounts are dropped unless the recipient is CRS_LU or CRS_DE, in
            ' which case they still get a file with no account reports.
            If RowFile.Details.Count = 0 AndAlso
                Not (Me.Meldung.Empfaenger).IsAnyOf({"CRS_LU", "CRS_DE"}) Then
                Continue For
            End If
            Dim arrAdditionalErrors As New List(Of String)
            ' For DE patch and test-patch reports, all accounts are removed from the part before
            ' the loop. No account report or account check then runs for them, and the part object
            ' itself keeps the empty list.
            If oElmaCRS.MeldungLand = "DE" AndAlso Me.PatchType.IsAnyOf({mdReporting.enSubmissionType.enPatchReport, mdReporting.enSubmissionType.enTestPatchReport}) Then
                RowFile.Details.Clear()
            End If
            ' Checks only collect messages: an account or person with an error is still added to
            ' the request.
            For Each Account In RowFile.Details
                If Account.AccountClosed AndAlso
                Not clReportingCRS.CheckAccountClosed(Account.AccountClosed, Account.AccountBalance) Then
                    arrAdditionalErrors.Add(_TF("Beim Datensatz ""{0}"" der Meldung ""{1}"" ist der Kontowert nicht 0, obwohl das Konto geschlossen ist.", Account.Key, RowFile.Key))
                End If

                Dim CrsAccount As New clElmaCRS.clCRSAccount
                CrsAccount.AccountNumber = Account.AccountNo                                            ' Eindeutige Kontonummer (max. 36 Zeichen)
                CrsAccount.Balance = mdTypes.MakeDecimal(Account.AccountBalance)                        ' Kontostand am Ende des Kalenderjahres oder einem anderen geeigneten Meldezeitraum
                CrsAccount.CRS501PaymentDividends = Account.AccountDividend                             ' Bruttobetrag der in bar gezahlten oder in bar gutgeschriebenen Dividenden
                CrsAccount.CRS502PaymentInterest = Account.AccountInterest                              ' Bruttobetrag der in bar gezahlten oder in bar gutgeschriebenen Zinsen 
                CrsAccount.CRS503PaymentRedemptions = Account.AccountRedemption                         ' Bruttobetrag der in bar gezahlten oder in bar gutgeschriebenen Rückzahlungen (einschließlich Rückkäufe) 
                CrsAccount.CRS504PaymentOther = Account.AccountOther                                    ' Bruttobetrag der in bar gezahlten oder in bar gutgeschriebenen sonstigen Erträge, die aus Vermögenswerten erzielt werden, die auf dem Konto verwahrt werden 
                CrsAccount.Currency = Account.AccountCurrency                                           ' Code der Währung, in der die zu meldenden Beträge ausgewiesen sind. Hier gilt die im ISO-Standard 4217 festgelegte dreistellige Kodierung
                CrsAccount.RecordID = Account.Key                                                       ' TFS 119074
                CrsAccount.OldRecordID = Account.OldKey
                CrsAccount.AccountTypeClosed = Account.AccountClosed
                CrsAccount.AccountTypeDormant = Account.AccountDormant
                CrsAccount.AccountTypeUndocumented = Account.AccountUndocumented
                For Each Person In Account.Details
                    If mdTools.IsEmpty(Person.TaxCountry) Then
                        arrAdditionalErrors.Add(_TF("Beim Personendatensatz ""{0}"" ({1}) ist das Steuerland nicht hinterlegt.", If(Person.IsNaturalPerson, Person.FirstName & " " & Person.LastName, Person.CompanyName), Person.Key))
                    Else
                        ' Undocumented accounts need DE as the single tax country. Other accounts
                        ' need every listed country found by CheckCRSCountry for the report
                        ' period. An empty tax country is reported and skips both checks.
                        If Account.AccountUndocumented Then
                            If Not clReportingCRS.CheckAccountUndocumented(Account.AccountUndocumented, Person.TaxCountry) Then
                                arrAdditionalErrors.Add(_TF("Beim Personendatensatz ""{0}"" ({1}) ist das Konto undokumentiert. Das Steuerland muss ""DE"" sein", If(Person.IsNaturalPerson, Person.FirstName & " " & Person.LastName, Person.CompanyName), Person.Key))
                            End If
                        Else
                            If Not clReportingCRS.CheckCRSCountry(Me.DataBlock, Person.TaxCountry, Me.Meldung.LieferungPeriode) Then
                                arrAdditionalErrors.Add(_TF("Beim Personendatensatz ""{0}"" ({1}) sind Steuerländer hinterlegt, die nicht am CRS-Verfahren teilnehmen.", If(Person.IsNaturalPerson, Person.FirstName & " " & Person.LastName, Person.CompanyName), Person.Key))
                            End If
                        End If
                    End If
                    ' The address line joins both stored lines with CRLF before passing the result
                    ' through clStrUtil.Trim.
                    CrsAccount.Persons.Add(New clElmaCRS.clCRSAccount.clCRSPersons() With {.IsHolder = Person.IsHolder,
                    .IsNaturalPerson = Person.IsNaturalPerson,
                    .AddressCountry = Person.AddressCountry,
                    .BirthCity = Person.BirthCity,
                    .BirthDate = Person.BirthDay,
                    .AddressLine = clStrUtil.Trim(Person.AddressLine1 & vbCrLf & Person.AddressLine2),
                    .FirstName = Person.FirstName,
                    .LastName = Person.LastName,
                    .TaxResidencyCountry = Person.TaxCountry,
                    .TIN = Person.TaxNo,
                    .CompanyName = Person.CompanyName,
                    .ControllingType = Person.ControllingType,
                    .OrganisationHolderType = Person.OrganisationHolderType})
                Next

                oElmaCRS.AddAccountReport(CrsAccount)
            Next

            ' Without oProgress, any answer other than "Ja" returns the files gathered so far.
            ' After "Ja" with the debug flag ADD_OPTION_CREATE_REPORT_WITH_ERRORS set, the second
            ' dialog returns on "Abbrechen" (1000) and continues on anything else. Without the
            ' flag, the notice is shown and the run returns too.
            If arrAdditionalErrors.Count > 0 Then
                If oProgress Is Nothing Then
                    If mdTools.ShowInfo(mdForm.GetRunningMainForm(), _T("Fehlerhafte Daten"), _T("Es sind fehlerhafte Datensätze vorhanden." & vbCrLf &
                                           "Soll die Dateierzeugung trotzdem fortgesetzt werden?"), String.Join(vbCrLf, arrAdditionalErrors.ToArray), Nothing, {_T("Ja") & "|1000", _T("Abbrechen") & "|2000"}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Question) <> 1000 Then
                        Return oFiles
                    Else
                        If mdTools.IsDebugFlagTrue("ADD_OPTION_CREATE_REPORT_WITH_ERRORS", False) Then
                            If mdTools.ShowInfo(Nothing, Nothing, _T("Fehler bei der XSD-Prüfung" & vbCrLf & "Bitte verwenden Sie die Prüfberichte, um genauere Informationen zu den fehlerhaften Daten zu erhalten." & vbCrLf & "Alternativ können die Details angezeigt werden."), _T("Die Prüfberichte können in den Berichtsvorlagen heruntergeladen werden"),
                            _T("Technische Fehlermeldung:") & vbCrLf & String.Join(vbCrLf, arrAdditionalErrors.ToArray), {_T("Abbrechen") & "|1000", _T("Trotzdem erzeugen") & "|2000"}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Question, False) <> 1000 Then
                            Else
                                Return oFiles
                            End If
                        Else
                            mdTools.ShowInfo(Nothing, Nothing, _T("Fehler bei der XSD-Prüfung" & vbCrLf & "Bitte verwenden Sie die Prüfberichte, um genauere Informationen zu den fehlerhaften Daten zu erhalten." & vbCrLf & "Alternativ können die Details angezeigt werden."), _T("Die Prüfberichte können in den Berichtsvorlagen heruntergeladen werden"),
                            _T("Technische Fehlermeldung:") & vbCrLf & String.Join(vbCrLf, arrAdditionalErrors.ToArray), Nothing, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Question, False)
                            Return oFiles
                        End If

                    End If
                Else
                    ' With oProgress, No returns immediately and a False BooleanResult skips only
                    ' this part. Otherwise the debug flag chooses between a second yes/no question
                    ' and a text-only notice followed by a return.
                    Dim parts As New clUserInteraction.clPart("error in report")
                    parts.Title = _T("Fehlerhafte Daten")
                    parts.Message = _T("Es sind fehlerhafte Datensätze vorhanden." & vbCrLf &
                                           "Soll die Dateierzeugung trotzdem fortgesetzt werden?" & vbCrLf & String.Join(vbCrLf, arrAdditionalErrors.ToArray))
                    parts.PartType = clUserInteraction.clPart.enInteractionPartType.YesNoQuestion

                    Dim res = Await oProgress.ShowUserActionAsync(New clUserInteraction() With {.Parts = {parts}, .Style = New clUserInteraction.clStyle() With {.Icon = "info"}})

                    Dim dlgResult = res
                    If dlgResult = DialogResult.No Then
                        Return oFiles
                    ElseIf parts.BooleanResult = TriState.False Then
                        Continue For
                    ElseIf mdTools.IsDebugFlagTrue("ADD_OPTION_CREATE_REPORT_WITH_ERRORS", False) Then
                        Dim parts2 As New clUserInteraction.clPart("error in xsd")
                        parts2.Title = _T("Fehler bei der XSD-Prüfung")
                        parts2.Message = _T("Fehler bei der XSD-Prüfung" & vbCrLf & "Bitte verwenden Sie die Prüfberichte, um genauere Informationen zu den fehlerhaften Daten zu erhalten." & vbCrLf &
                                            "Alternativ können die Details angezeigt werden." & vbCrLf & _T("Die Prüfberichte können in den Berichtsvorlagen heruntergeladen werden.") & vbCrLf & _T("Trotzdem erzeugen?"))
                        parts2.Details = _T("Technische Fehlermeldung:") & vbCrLf & String.Join(vbCrLf, arrAdditionalErrors.ToArray)
                        parts2.PartType = clUserInteraction.clPart.enInteractionPartType.YesNoQuestion

                        Dim res2 = Await oProgress.ShowUserActionAsync(New clUserInteraction() With {.Parts = {parts2}, .Style = New clUserInteraction.clStyle() With {.Icon = "info"}})

                        Dim dlgResult2 = res2
                        If dlgResult2 = DialogResult.No Then
                            Return oFiles
                        End If
                    Else
                        Dim parts2 As New clUserInteraction.clPart("error in xsd")
                        parts2.Title = _T("Fehler bei der XSD-Prüfung")
                        parts2.Message = _T("Fehler bei der XSD-Prüfung" & vbCrLf & "Bitte verwenden Sie die Prüfberichte, um genauere Informationen zu den fehlerhaften Daten zu erhalten." & vbCrLf &
                                            "Alternativ können die Details angezeigt werden." & vbCrLf & _T("Die Prüfberichte können in den Berichtsvorlagen heruntergeladen werden.") & vbCrLf & _T("Trotzdem erzeugen?"))
                        parts2.Details = _T("Technische Fehlermeldung:") & vbCrLf & String.Join(vbCrLf, arrAdditionalErrors.ToArray)
                        parts2.PartType = clUserInteraction.clPart.enInteractionPartType.TextOnly

                        Await oProgress.ShowUserActionAsync(New clUserInteraction() With {.Parts = {parts2}, .Style = New clUserInteraction.clStyle() With {.Icon = "info"}})

                        Return oFiles
                    End If
                End If
            End If

            Dim strXsdErrors As New List(Of String)
            Dim oXml As XDocument
            Dim doReportString As String

            ' The document is first built with True. If that throws, it is rebuilt with False and
            ' serialised the same way, then validated against the XSD and walked by SetErrors.
            ' strXsdErrors is filled only on that path.
            Try
                oXml = oElmaCRS.CreateRequestDocument(True)

                ' For LU the text goes through an XmlWriter: UTF-8 without a byte-order mark,
                ' indented, with CRLF line breaks. The writer omits the declaration, which is then
                ' prepended from oXml.Declaration with a CRLF so it appears once.
                Select Case oElmaCRS.EmpfaengerLand
                    Case "LU"
                        Dim oSettings As New XmlWriterSettings
                        oSettings.NewLineHandling = NewLineHandling.Entitize
                        oSettings.NewLineChars = vbCrLf
                        oSettings.Encoding = New UTF8Encoding(False)
                        oSettings.ConformanceLevel = ConformanceLevel.Document
                        oSettings.OmitXmlDeclaration = True
                        oSettings.Indent = True
                        Dim oStream As New MemoryStream
                        Using oWriter = XmlWriter.Create(oStream, oSettings)
                            oXml.Save(oWriter)
                        End Using
                        ' With NewLineHandling.Entitize a CR inside text is written as &#xD;,
                        ' but the LF after it stays a raw line feed. This replacement turns
                        ' each such pair into &#xD;&#xA;, so both characters survive a reader
                        ' that normalises line breaks. Line breaks from indentation contain no
                        ' &#xD; and are not touched.
                        doReportString = oXml.Declaration.ToString & vbCrLf & Encoding.UTF8.GetString(oStream.ToArray).Replace("&#xD;" & vbLf, "&#xD;&#xA;")
                    Case Else
                        ' XDocument.ToString leaves out the declaration, so it is prepended here
                        ' as well.
                        doReportString = oXml.Declaration.ToString & vbCrLf & oXml.ToString
                End Select

            Catch ex As Exception
                oXml = oElmaCRS.CreateRequestDocument(False)

                Select Case oElmaCRS.EmpfaengerLand
                    Case "LU"
                        Dim oSettings As New XmlWriterSettings
                        oSettings.NewLineHandling = NewLineHandling.Entitize
                        oSettings.NewLineChars = vbCrLf
                        oSettings.Encoding = New UTF8Encoding(False)
                        oSettings.ConformanceLevel = ConformanceLevel.Document
                        oSettings.OmitXmlDeclaration = True
                        oSettings.Indent = True
                        Dim oStream As New MemoryStream
                        Using oWriter = XmlWriter.Create(oStream, oSettings)
                            oXml.Save(oWriter)
                        End Using
                        doReportString = oXml.Declaration.ToString & vbCrLf & Encoding.UTF8.GetString(oStream.ToArray).Replace("&#xD;" & vbLf, "&#xD;&#xA;")
                    Case Else
                        doReportString = oXml.Declaration.ToString & vbCrLf & oXml.ToString
                End Select

                ' Validation parses doReportString, the text that will be stored, rather than the
                ' in-memory tree.
                strXsdErrors = oElmaCRS.ValidateXmlAccordingXSD(XDocument.Parse(doReportString), oElmaCRS.GetXSDRootNamespace, oElmaCRS.GetXSDRessourcePath)
                arrErrors.Clear()
                Me.SetErrors(oXml.Root, arrErrors)
                ' Soft errors start with a heading naming the product, followed by one "ist leer"
                ' line per empty element that SetErrors found.
                arrSoftErrors.Add(_TF("XSD-Fehler bei Produkt {0}:", RowFile.oFonds.ProductName))

                For Each r In arrErrors
                    arrSoftErrors.Add(r.Description)
                Next
            End Try

            ' Without oProgress, "Abbrechen" (1000) skips this part and any other answer keeps it.
            ' With oProgress, No or a False BooleanResult skips it. A kept file carries the errors
            ' in Errortext.
            If strXsdErrors.Count > 0 Then
                If oProgress Is Nothing Then
                    If mdTools.ShowInfo(Nothing, Nothing, _T("Fehler bei der XSD-Prüfung" & vbCrLf & "Bitte verwenden Sie die Prüfberichte, um genauere Informationen zu den fehlerhaften Daten zu erhalten."), _T("Die Prüfberichte können in den Berichtsvorlagen heruntergeladen werden.") & vbCrLf & vbCrLf & String.Join(vbCrLf, arrSoftErrors.ToArray),
                                    _T("Technische Fehlermeldung:") & vbCrLf & String.Join(vbCrLf, strXsdErrors.ToArray), {_T("Abbrechen") & "|1000", _T("Trotzdem erzeugen") & "|2000"}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Question, False) <> 1000 Then
                    Else
                        Continue For
                    End If

                Else
                    Dim parts2 As New clUserInteraction.clPart("error in xsd2")
                    parts2.Title = _T("Fehler bei der XSD-Prüfung")
                    parts2.Message = _T("Fehler bei der XSD-Prüfung" & vbCrLf & "Bitte verwenden Sie die Prüfberichte, um genauere Informationen zu den fehlerhaften Daten zu erhalten." & vbCrLf & _T("Die Prüfberichte können in den Berichtsvorlagen heruntergeladen werden.") & vbCrLf & vbCrLf &
                                        String.Join(vbCrLf, arrSoftErrors.ToArray) & vbCrLf & _T("Trotzdem erzeugen?"))
                    parts2.Details = _T("Technische Fehlermeldung:") & vbCrLf & String.Join(vbCrLf, strXsdErrors.ToArray)
                    parts2.PartType = clUserInteraction.clPart.enInteractionPartType.YesNoQuestion

                    Dim res2 = Await oProgress.ShowUserActionAsync(New clUserInteraction() With {.Parts = {parts2}, .Style = New clUserInteraction.clStyle() With {.Icon = "info"}})

                    Dim dlgResult2 = res2
                    If dlgResult2 = DialogResult.No OrElse parts2.BooleanResult = TriState.False Then
                        Continue For
                    End If
                End If

            End If

            ' Elements named NotImplemented and non-empty Info attributes are removed from the
            ' tree before StripOptionals runs on its root.
            For Each el In (From e In oXml.Descendants Where e.Name.LocalName = "NotImplemented").ToList
                el.Remove()
            Next
            For Each el In (From e In oXml.Descendants Where mdTools.IsNotEmpty(e.Attribute("Info")?.Value)).ToList
                el.Attributes.Where(Function(e) e.Name = "Info").Remove()
            Next

            StripOptionals(oXml.Root)
            oFile.Type = clFileTransmission.enTransmissionType.enELMACRS
            oFile.DocumentData = doReportString
            If (Me.Meldung.Empfaenger).IsAnyOf({"CRS_LU"}) Then
#Disable Warning BC42016
                ' LU file names are CRS_, a local timestamp, CRS702 when an old message ID exists
                ' (else CRS701), the period, B, strName, the RFI identifier, and T for test or P
                ' for production. Argument 5, the period, sits third in the pattern.
                oFile.FileName = String.Format("CRS_{0}_{1}_{5}_B_{2}_{3}_{4}.xml", Date.Now.ToString("yyyyMMddHHmmss"), If(mdTools.IsNotEmpty(oElmaCRS.OldMessageID), "CRS702", "CRS701"), strName, strPersonalOrBusinessIdentificationNumber, If(Me.Meldung.LieferungTestMeldung, "T"c, "P"c), Me.Meldung.LieferungPeriode)
#Enable Warning BC42016
            Else
                ' Other recipients get m5_cs_ plus the lower-cased BZStNr, the account ID, and
                ' MessageID from its third character on. A MessageID shorter than two characters
                ' makes Substring throw.
                oFile.FileName = String.Format("m5_cs_{0}_{1}_{2}.xml", dtaConfig.KiStAvDL_BZStNr.ToLower, dtaConfig.KiStAvDL_AccountID.ToLower, (oElmaCRS.MessageID.Substring(2).ToLower))        ' Der Dateiname, wie er später auch an den Api gehen wird
            End If


            oFile.FileType = "xml"                                                                        ' Der Dateityp
            oFile.MeldungsID = RowFile.Key                                                          ' Schlüssel der Meldung
            oFile.MeldungsKopfID = RowFile.MeldungsKopfID                                           ' Schlüssel des Meldungskopfes, auf den verwiesen wird
            oFile.Produkt = RowFile.Produkt                                                         ' Schlüssel des oFonds, falls bei einem Patch mehrere oFonds bearbeitet werden
            oFile.SubmissionType = Me.PatchType                                                            ' Typ des Patches
            ' When the caller passed enNothing, the type becomes enTestNewReport only for test
            ' reports sent as OECD1; every other case becomes enNewReport.
            If oFile.SubmissionType = mdReporting.enSubmissionType.enNothing Then
                If Me.Meldung.LieferungTestMeldung AndAlso (oElmaCRS.RequestType = "OECD1") Then
                    oFile.SubmissionType = mdReporting.enSubmissionType.enTestNewReport
                Else
                    oFile.SubmissionType = mdReporting.enSubmissionType.enNewReport
                End If
            End If
            ' Errortext is set only when the user chose to keep a file despite XSD errors.
            If strXsdErrors.Count > 0 Then oFile.Errortext = _T("Fehler bei der Dateierstellung:") & vbCrLf & String.Join(vbCrLf, strXsdErrors.ToArray)                                             ' Eventuell aufgetretener Fehler beim Erzeugen der Datei

            oFiles.Add(oFile)

        Next

        ' Skipped parts and parts cut off by an early return leave no entry, so the list can be
        ' shorter than MeldungsTeile or empty.
        Return oFiles
    End Function

End Class

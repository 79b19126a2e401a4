' Writes and reads SEPA XML for payment files. CreateContent checks the ticked transactions
' through CheckTransaction, which records failures per transaction id in the shared Errors, and
' returns an empty string on any error. Otherwise it builds a group header and payment information
' blocks: one block for all credit transfers, or one per mandate sequence for direct debits.
' LoadContent reverses this, taking transfer or debit and the format version from the root
' namespace. PatchText keeps names and purposes to the allowed characters.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports mimevel.common.csharp

''' <summary>
''' SEPA payment file (ISO 20022): pain.001 for credit transfers, pain.008 for direct debits, in
''' the version that SepaFormat of the payment file selects.
''' </summary>
Public Class clPaymentSEPA
    Inherits clPaymentReaderWriter

    ''' <summary>
    ''' Each value covers one pain.001 and one pain.008 version; GetMessageName picks the one that
    ''' fits the kind of payment.
    ''' </summary>
    Public Enum enSepaFormat
        <Description("pain.001.001.03 / pain.008.001.02")> Pain_001_001_03 = 0
        <Description("pain.001.001.09 / pain.008.001.08")> Pain_001_001_09 = 1
    End Enum

    ''' <summary>
    ''' Two-letter codes between single spaces, so a two-letter input can only match a whole code:
    ''' "de" becomes "DE" and passes, "US" fails.
    ''' </summary>
    Private Const SEPA_COUNTRIES As String = "AD AT BE BG CH CY CZ DE DK EE ES FI FR GB GI GR HR HU IE IS IT LI LT LU LV MC MT NL NO PL PT RO SE SI SK SM VA"
    ''' <summary>
    ''' The message name is appended to form the namespace, so pain.001.001.09 gives
    ''' urn:iso:std:iso:20022:tech:xsd:pain.001.001.09; IsFileOfType tests against the same prefix.
    ''' </summary>
    Private Const NS_PREFIX As String = "urn:iso:std:iso:20022:tech:xsd:"

    Public Sub New()
    End Sub

    Public Sub New(oData As clPaymentFile)
        MyBase.New(oData)
    End Sub

    Public Shared Function IsSepaCountry(strCountry As String) As Boolean
        Return Not String.IsNullOrEmpty(strCountry) AndAlso strCountry.Length = 2 AndAlso SEPA_COUNTRIES.Contains(strCountry.ToUpper)
    End Function

    ''' <summary>
    ''' Brings a name into the SEPA character set: umlauts are spelled out (the 2019 format keeps
    ''' them and '&amp;'), other characters become spaces, and the result is cut to 70 characters.
    ''' </summary>
    Public Shared Function PatchAccountHolder(strName As String, nFormat As enSepaFormat) As String
        Return PatchText(strName, nFormat, 70)
    End Function

    ''' <summary>
    ''' Empty or null input comes back unchanged. Example: "Müller &amp; Söhne" in the 03 format
    ''' becomes "Mueller &amp; Soehne", the "&amp;" turns into a space and the doubled space
    ''' collapses, giving "Mueller Soehne"; in the 09 format it stays "Müller &amp; Söhne".
    ''' </summary>
    Private Shared Function PatchText(strName As String, nFormat As enSepaFormat, nMaxLength As Integer) As String
        If String.IsNullOrEmpty(strName) Then Return strName
        Dim strAllowed As String = "a-zA-Z0-9/?:().,'+ -"
        If nFormat = enSepaFormat.Pain_001_001_09 Then
            strAllowed &= "ÄÖÜäöüß&"
        Else
            ' Umlauts are spelled out before the filter runs, so they survive as two letters
            ' instead of becoming spaces.
            For Each arrPair In {({"Ä", "Ae"}), ({"Ö", "Oe"}), ({"Ü", "Ue"}), ({"ä", "ae"}), ({"ö", "oe"}), ({"ü", "ue"}), ({"ß", "ss"})}
                strName = strName.Replace(arrPair(0), arrPair(1))
            Next
        End If
        strName = Regex.Replace(Regex.Replace(strName, "[^" & strAllowed & "]", " "), " {2,}", " ").Trim()
        ' The cut comes after cleaning, so spelled-out umlauts count towards the limit.
        Return Left(strName, nMaxLength)
    End Function

    Public Overrides Function GetDefaultEncoding() As String
        Return "utf-8"
    End Function

    Public Overloads Function CreateContent() As String
        Return CreateContent(False)
    End Function

    ''' <summary>
    ''' Transfers use pain.001 and direct debits pain.008; a direct debit in the 09 format, for
    ''' example, gives pain.008.001.08.
    ''' </summary>
    Private Function GetMessageName() As String
        If Data.Zahlungsart Then
            Return If(Data.SepaFormat = enSepaFormat.Pain_001_001_09, "pain.001.001.09", "pain.001.001.03")
        Else
            Return If(Data.SepaFormat = enSepaFormat.Pain_001_001_09, "pain.008.001.08", "pain.008.001.02")
        End If
    End Function

    ''' <summary>
    ''' Records each failure under lID in Errors and returns False when any error is stored for that
    ''' id, including ones recorded before this call. An empty currency counts as EUR, and only
    ''' direct debits need a mandate reference.
    ''' </summary>
    Public Overrides Function CheckTransaction(oPaymentTransaction As clPaymentTransaction, lID As Integer) As Boolean
        With oPaymentTransaction
            If .IBAN.IsEmpty Then Errors.SetErrorTrans("IBAN fehlt", lID)
            If .Value <= 0 Then Errors.SetErrorTrans("Betrag muss größer als 0 sein", lID)
            If Not String.IsNullOrEmpty(.Currency) AndAlso .Currency <> "EUR" Then Errors.SetErrorTrans("Währung muss EUR sein", lID)
            If Not Data.Zahlungsart AndAlso String.IsNullOrEmpty(.Mandate.MandateReference) Then Errors.SetErrorTrans("Mandatsreferenz fehlt", lID)
        End With
        Return Not Errors.TransErrors.ContainsKey(lID)
    End Function

    ''' <summary>
    ''' Only ticked transactions are written. All checks run before anything is built, so every
    ''' problem is collected in Errors, and any error makes the result an empty string.
    ''' </summary>
    Public Overrides Function CreateContent(bIsTest As Boolean) As String
        Dim lstTrans = Data.CheckedTransactions
        If lstTrans.Count = 0 Then
            Errors.SetError(New MimevelError("BT-10161", "Initialisierungsfehler: Es sind keine Transaktionen (modata.Transactions) vorhanden!", "Initializationerror: There are no transactions (modata.Transactions)!"))
        End If
        If Data.BankAccount Is Nothing OrElse Data.BankAccount.IBAN.IsEmpty Then
            Errors.SetError(New MimevelError("BT-10162", "Initialisierungsfehler: Die IBAN des Auftraggebers fehlt!", "Initializationerror: The IBAN of the ordering party is missing!"))
        End If
        ' Ids here are positions in the ticked list, starting at 1, not positions in Transactions.
        For nID As Integer = 1 To lstTrans.Count
            CheckTransaction(lstTrans(nID - 1), nID)
        Next
        If Errors.IsError Then Return ""

        ' The 09 format names the BIC tag BICFI and wraps the requested execution date in Dt.
        Dim bNew As Boolean = Data.SepaFormat = enSepaFormat.Pain_001_001_09
        Dim ns As XNamespace = NS_PREFIX & GetMessageName()
        Dim strBicTag As String = If(bNew, "BICFI", "BIC")
        ' Without a MessageId a 14-digit timestamp is used; either one is cut to 35 characters and
        ' also serves as the payment information id.
        Dim strMsgId As String = Left(If(Data.MessageId, Date.Now.ToString("yyyyMMddHHmmss")), 35)
        Dim strDate As String = GetDateISO(Data.ExecutionDate)

        ' A missing BIC is written as Othr/Id NOTPROVIDED instead of an empty BIC tag.
        Dim fnAgent = Function(oBic As clTristateString) New XElement(ns + "FinInstnId",
            If(oBic.IsEmpty, New XElement(ns + "Othr", New XElement(ns + "Id", "NOTPROVIDED")), New XElement(ns + strBicTag, oBic.Value)))
        Dim fnAccount = Function(oIban As clTristateString) New XElement(ns + "Id", New XElement(ns + "IBAN", oIban.Value))
        ' Invariant culture with two decimals, so 12.5 is written as 12.50 whatever the machine's
        ' number format.
        Dim fnAmount = Function(nValue As Decimal, strName As String) New XElement(ns + strName, New XAttribute("Ccy", "EUR"), nValue.ToString("0.00", CultureInfo.InvariantCulture))
        ' Returns the elements that go inside a party: the name always, the postal address only
        ' when the file asks for addresses and the transaction has a country. The own account is
        ' passed without a transaction, so it gets the name only.
        Dim fnParty = Function(strName As String, oTrans As clPaymentTransaction)
                          Dim xParty As New XElement(ns + "Nm", PatchAccountHolder(strName, Data.SepaFormat))
                          If oTrans Is Nothing OrElse Not Data.WithAddress OrElse String.IsNullOrEmpty(oTrans.Country) Then Return {xParty}
                          Dim xAdr As New XElement(ns + "PstlAdr")
                          ' Structured addresses give street, town and country as separate tags;
                          ' otherwise the country comes first, then street and town as two address
                          ' lines.
                          If Data.WithStructuredAddress Then
                              xAdr.Add(New XElement(ns + "StrtNm", PatchAccountHolder(oTrans.Street, Data.SepaFormat)), New XElement(ns + "TwnNm", PatchAccountHolder(oTrans.Town, Data.SepaFormat)), New XElement(ns + "Ctry", oTrans.Country))
                          Else
                              xAdr.Add(New XElement(ns + "Ctry", oTrans.Country), New XElement(ns + "AdrLine", PatchAccountHolder(oTrans.Street, Data.SepaFormat)), New XElement(ns + "AdrLine", PatchAccountHolder(oTrans.Town, Data.SepaFormat)))
                          End If
                          Return {xParty, xAdr}
                      End Function
        ' Joins the non-empty purpose lines with spaces and cleans them to 140 characters; a
        ' missing purpose array gives an empty Ustrd.
        Dim fnPurpose = Function(oTrans As clPaymentTransaction) New XElement(ns + "RmtInf", New XElement(ns + "Ustrd",
            PatchText(String.Join(" ", If(oTrans.Purpose, {}).Where(Function(s) Not String.IsNullOrEmpty(s))), Data.SepaFormat, 140)))

        ' Count and control sum cover all ticked transactions; values 10 and 2.5 give NbOfTxs 2
        ' and CtrlSum 12.50.
        Dim xGroupHeader As New XElement(ns + "GrpHdr",
            New XElement(ns + "MsgId", strMsgId),
            New XElement(ns + "CreDtTm", Date.Now.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)),
            New XElement(ns + "NbOfTxs", lstTrans.Count),
            New XElement(ns + "CtrlSum", lstTrans.Sum(Function(t) t.Value).ToString("0.00", CultureInfo.InvariantCulture)),
            New XElement(ns + "InitgPty", New XElement(ns + "Nm", PatchAccountHolder(Data.BankAccount.HolderAddress.Name, Data.SepaFormat))))
        Dim xRoot As XElement

        If Data.Zahlungsart Then
            ' Express transfers carry the SEPA_RAPIDMONEYTRANSFER service code, which LoadContent
            ' compares against to tell them apart from plain transfers.
            Dim strService As String = If(Data.PaymentType = enZahlungsverkehrsart.SEPA_EIL_UEBERWEISUNG, SEPA_RAPIDMONEYTRANSFER, "SEPA")
            ' All credit transfers go into one block whose id is the message id; the ordering
            ' account is the debtor.
            Dim xPmtInf As New XElement(ns + "PmtInf",
                New XElement(ns + "PmtInfId", strMsgId),
                New XElement(ns + "PmtMtd", "TRF"),
                New XElement(ns + "BtchBookg", If(Data.BatchBooking, "true", "false")),
                New XElement(ns + "NbOfTxs", lstTrans.Count),
                New XElement(ns + "CtrlSum", lstTrans.Sum(Function(t) t.Value).ToString("0.00", CultureInfo.InvariantCulture)),
                New XElement(ns + "PmtTpInf", New XElement(ns + "SvcLvl", New XElement(ns + "Cd", strService))),
                New XElement(ns + "ReqdExctnDt", If(bNew, CObj(New XElement(ns + "Dt", strDate)), strDate)),
                New XElement(ns + "Dbtr", fnParty(Data.BankAccount.HolderAddress.Name, Nothing)),
                New XElement(ns + "DbtrAcct", fnAccount(Data.BankAccount.IBAN)),
                New XElement(ns + "DbtrAgt", fnAgent(Data.BankAccount.BIC)),
                New XElement(ns + "ChrgBr", "SLEV"))
            For Each oTrans In lstTrans
                xPmtInf.Add(New XElement(ns + "CdtTrfTxInf",
                    New XElement(ns + "PmtId", New XElement(ns + "EndToEndId", oTrans.EndToEndID)),
                    New XElement(ns + "Amt", fnAmount(oTrans.Value, "InstdAmt")),
                    New XElement(ns + "CdtrAgt", fnAgent(oTrans.BIC)),
                    New XElement(ns + "Cdtr", fnParty(oTrans.Name.Value, oTrans)),
                    New XElement(ns + "CdtrAcct", fnAccount(oTrans.IBAN)),
                    fnPurpose(oTrans)))
            Next
            xRoot = New XElement(ns + "CstmrCdtTrfInitn", xGroupHeader, xPmtInf)
        Else
            xRoot = New XElement(ns + "CstmrDrctDbtInitn", xGroupHeader)
            ' One payment information block per mandate sequence, as the scheme requires.
            For Each oGroup In lstTrans.GroupBy(Function(t) t.Mandate.Sequence)
                ' The message id is cut to 30 characters before the hyphen and sequence name, so
                ' each block gets its own id. The sequence enum name is written into SeqTp as it
                ' stands, and LoadContent reads it back with Enum.Parse. The block's creditor id
                ' is taken from its first transaction.
                Dim xPmtInf As New XElement(ns + "PmtInf",
                    New XElement(ns + "PmtInfId", Left(strMsgId, 30) & "-" & oGroup.Key.ToString),
                    New XElement(ns + "PmtMtd", "DD"),
                    New XElement(ns + "BtchBookg", If(Data.BatchBooking, "true", "false")),
                    New XElement(ns + "NbOfTxs", oGroup.Count),
                    New XElement(ns + "CtrlSum", oGroup.Sum(Function(t) t.Value).ToString("0.00", CultureInfo.InvariantCulture)),
                    New XElement(ns + "PmtTpInf", New XElement(ns + "SvcLvl", New XElement(ns + "Cd", "SEPA")),
                                 New XElement(ns + "LclInstrm", New XElement(ns + "Cd", "CORE")),
                                 New XElement(ns + "SeqTp", oGroup.Key.ToString)),
                    New XElement(ns + "ReqdColltnDt", strDate),
                    New XElement(ns + "Cdtr", fnParty(Data.BankAccount.HolderAddress.Name, Nothing)),
                    New XElement(ns + "CdtrAcct", fnAccount(Data.BankAccount.IBAN)),
                    New XElement(ns + "CdtrAgt", fnAgent(Data.BankAccount.BIC)),
                    New XElement(ns + "ChrgBr", "SLEV"),
                    New XElement(ns + "CdtrSchmeId", New XElement(ns + "Id", New XElement(ns + "PrvtId", New XElement(ns + "Othr",
                        New XElement(ns + "Id", oGroup.First.Mandate.CreditorID),
                        New XElement(ns + "SchmeNm", New XElement(ns + "Prtry", "SEPA")))))))
                ' Here the amount sits directly in DrctDbtTxInf, while transfers wrap it in Amt;
                ' LoadContent searches InstdAmt among descendants, so it reads both.
                For Each oTrans In oGroup
                    xPmtInf.Add(New XElement(ns + "DrctDbtTxInf",
                        New XElement(ns + "PmtId", New XElement(ns + "EndToEndId", oTrans.EndToEndID)),
                        fnAmount(oTrans.Value, "InstdAmt"),
                        New XElement(ns + "DrctDbtTx", New XElement(ns + "MndtRltdInf",
                            New XElement(ns + "MndtId", oTrans.Mandate.MandateReference),
                            New XElement(ns + "DtOfSgntr", GetDateISO(oTrans.Mandate.MandateSigned)),
                            New XElement(ns + "AmdmntInd", If(oTrans.Mandate.AmendmentIndicator, "true", "false")))),
                        New XElement(ns + "DbtrAgt", fnAgent(oTrans.BIC)),
                        New XElement(ns + "Dbtr", fnParty(oTrans.Name.Value, oTrans)),
                        New XElement(ns + "DbtrAcct", fnAccount(oTrans.IBAN)),
                        fnPurpose(oTrans)))
                Next
                xRoot.Add(xPmtInf)
            Next
        End If

        ' XDocument.ToString leaves out the declaration, so it is prepended by hand with a line
        ' break.
        Dim oDoc As New XDocument(New XDeclaration("1.0", "UTF-8", Nothing), New XElement(ns + "Document", xRoot))
        Return oDoc.Declaration.ToString() & vbCrLf & oDoc.ToString()
    End Function

    ''' <summary>
    ''' Recognises a root Document in a pain.001 or pain.008 namespace under NS_PREFIX. Malformed
    ''' XML returns False; other exceptions reach the caller.
    ''' </summary>
    Public Overrides Function IsFileOfType(oStream As IO.Stream) As Boolean
        Try
            Dim oRoot = XDocument.Load(oStream).Root
            Return oRoot.Name.LocalName = "Document" AndAlso Regex.IsMatch(oRoot.Name.NamespaceName, "^" & NS_PREFIX & "pain\.00[18]\.")
        Catch ex As Xml.XmlException
            Return False
        End Try
    End Function

    Public Overrides Function CheckContent(strContent As String) As Boolean
        Using oStream As New IO.MemoryStream(Text.Encoding.UTF8.GetBytes(strContent))
            Return IsFileOfType(oStream)
        End Using
    End Function

    ''' <summary>
    ''' Reads a pain.001 or pain.008 file back into Data: the ordering account of the first
    ''' payment information block, and one transaction per payment.
    ''' </summary>
    Public Overrides Function LoadContent(strContent As String) As Boolean
        Dim oDoc = XDocument.Parse(strContent)
        ' Every element is looked up in the root's namespace, so one reader serves each version.
        Dim ns As XNamespace = oDoc.Root.Name.Namespace
        ' Tries the BICFI of the 09 format first, then BIC; an agent written as NOTPROVIDED yields
        ' Nothing.
        Dim fnBic = Function(x As XElement) If(x.Descendants(ns + "BICFI").FirstOrDefault, x.Descendants(ns + "BIC").FirstOrDefault)?.Value
        Dim fnAccount = Function(xName As XElement, xAcct As XElement, xAgent As XElement)
                            Dim strIban = xAcct.Descendants(ns + "IBAN").First.Value
                            Dim oHolder As New clAddress With {.Name1 = xName.Element(ns + "Nm")?.Value, .CountryCode = xName.Descendants(ns + "Ctry").FirstOrDefault?.Value}
                            ' The bank's country is the first two letters of the IBAN.
                            Dim oBank As New clAddress With {.CountryCode = strIban.Substring(0, 2)}
                            Return New clBankAccount(oHolder, oBank, "", "", strIban, fnBic(xAgent), "", "", Nothing)
                        End Function
        ' Takes the date from a Dt child if there is one, else from the element itself, so both
        ' versions of the execution date parse.
        Dim fnDate = Function(x As XElement) Date.ParseExact(If(x.Element(ns + "Dt"), x).Value, "yyyy-MM-dd", CultureInfo.InvariantCulture)

        Data.Zahlungsart = ns.NamespaceName.Contains("pain.001")
        ' pain.001.001.09 and pain.008.001.08 map to the newer format; every other version is
        ' treated as the older one.
        Data.SepaFormat = If(Regex.IsMatch(ns.NamespaceName, "pain\.00(1\.001\.09|8\.001\.08)$"), enSepaFormat.Pain_001_001_09, enSepaFormat.Pain_001_001_03)
        Data.MessageId = oDoc.Descendants(ns + "MsgId").First.Value
        ' Transactions are replaced, but an existing BankAccount is kept.
        Data.Transactions.Clear()
        ' The own side is the debtor for transfers and the creditor for direct debits; the
        ' transactions take the other side.
        Dim strOwn As String = If(Data.Zahlungsart, "Dbtr", "Cdtr")
        Dim strOther As String = If(Data.Zahlungsart, "Cdtr", "Dbtr")
        ' Type, batch booking and execution date are overwritten for each block, so a file with
        ' several blocks keeps the values of the last one; the bank account comes from the first
        ' block only.
        For Each xPmtInf In oDoc.Descendants(ns + "PmtInf")
            Dim strService = xPmtInf.Element(ns + "PmtTpInf")?.Element(ns + "SvcLvl")?.Element(ns + "Cd")?.Value
            Data.PaymentType = If(Not Data.Zahlungsart, enZahlungsverkehrsart.SEPA_LASTSCHRIFT, If(strService = SEPA_RAPIDMONEYTRANSFER, enZahlungsverkehrsart.SEPA_EIL_UEBERWEISUNG, enZahlungsverkehrsart.SEPA_UEBERWEISUNG))
            Data.BatchBooking = xPmtInf.Element(ns + "BtchBookg")?.Value = "true"
            Data.ExecutionDate = fnDate(If(xPmtInf.Element(ns + "ReqdExctnDt"), xPmtInf.Element(ns + "ReqdColltnDt")))
            If Data.BankAccount Is Nothing Then
                Data.BankAccount = fnAccount(xPmtInf.Element(ns + strOwn), xPmtInf.Element(ns + (strOwn & "Acct")), xPmtInf.Element(ns + (strOwn & "Agt")))
            End If
            ' Filled from the block for direct debits; the mandate fields are overwritten for each
            ' transaction before that transaction is created.
            Dim oMandate As New structMandateInfo
            If Not Data.Zahlungsart Then
                oMandate.Sequence = CType([Enum].Parse(GetType(enSEPASequence), xPmtInf.Descendants(ns + "SeqTp").First.Value), enSEPASequence)
                ' The last Id below CdtrSchmeId is the inner Othr/Id that CreateContent writes,
                ' because the outer Id contains it.
                oMandate.CreditorID = xPmtInf.Element(ns + "CdtrSchmeId").Descendants(ns + "Id").Last.Value
            End If
            For Each xTrans In xPmtInf.Elements.Where(Function(x) x.Name = ns + "CdtTrfTxInf" OrElse x.Name = ns + "DrctDbtTxInf")
                Dim xAmount = xTrans.Descendants(ns + "InstdAmt").First
                Dim xMandate = xTrans.Descendants(ns + "MndtRltdInf").FirstOrDefault
                If xMandate IsNot Nothing Then
                    oMandate.MandateReference = xMandate.Element(ns + "MndtId").Value
                    oMandate.MandateSigned = fnDate(xMandate.Element(ns + "DtOfSgntr"))
                    oMandate.AmendmentIndicator = xMandate.Element(ns + "AmdmntInd")?.Value = "true"
                End If
                ' The currency comes from the Ccy attribute, and the purpose is a one-element
                ' array holding the first Ustrd, or Nothing when there is none.
                Dim oTrans As New clPaymentTransaction(fnAccount(xTrans.Element(ns + strOther), xTrans.Element(ns + (strOther & "Acct")), xTrans.Element(ns + (strOther & "Agt"))),
                                                       Data.ExecutionDate, Decimal.Parse(xAmount.Value, CultureInfo.InvariantCulture), xAmount.Attribute("Ccy").Value,
                                                       {xTrans.Descendants(ns + "Ustrd").FirstOrDefault?.Value}, oMandate)
                oTrans.EndToEndID = xTrans.Descendants(ns + "EndToEndId").First.Value
                Data.Transactions.Add(oTrans)
            Next
        Next
        ' Returns True once parsing reaches the end; malformed or incomplete content throws rather
        ' than returning False.
        Return True
    End Function
End Class

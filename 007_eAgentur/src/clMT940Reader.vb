' Reads bank statements given as MT940 text, CAMT XML, a ZIP of CAMT files, raw bytes or a path to
' such a file, and flattens them into a DataTable with one row per transaction. Parse lets
' ImportData recognise the format from the leading characters and hand the data to MT940Parse or
' CAMTParse, which both build clAuszug statements holding clTransaction lines. The columns come
' from reflection, so a new public field in either class, or a new public property in
' clTransaction, becomes a column unless it carries an attribute. Both parsers keep a running
' balance per account and write it into each transaction's EndSaldo; CAMTParse also checks it
' against the opening and closing balances and, outside debug mode, throws on a mismatch.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports mimevel.common.Exceptions

''' <summary>
''' All members are Shared and the class holds no shared state; each parse call builds its own
''' statement list and balance dictionary.
''' </summary>
Public Class clMT940Reader

#Region " Public Functions "

    ''' <summary>
    ''' Accepts a String (MT940 text, CAMT XML or a file path) or a Byte array; any other type, or
    ''' data in an unrecognised format, yields the empty template table. Each row joins the
    ''' statement's fields with those of one transaction, so a statement without transactions
    ''' contributes no row.
    ''' </summary>
    Public Shared Function Parse(data) As DataTable
        ' die Datentabelle zusammenstellen...
        Dim oTable As DataTable = GetTableTemplate()
        Dim arrMembers As List(Of MemberInfo) = GetMembers()

        ' Some sources deliver MT940 with "@@" in place of line breaks, while MT940Parse only
        ' splits on CRLF. Example: "@@:20:STARTUMS@@:25:..." becomes CRLF ":20:STARTUMS" CRLF
        ' ":25:...", which IsMT940Data accepts because it starts with CRLF and a colon.
        If TypeOf (data) Is String Then
            If CStr(data).StartsWith("@@") OrElse CStr(data).Contains("STARTUMS@@:") Then
                data = CType(data, String).Replace("@@", vbCrLf)
            End If
        End If

        ' TableName is passed ByRef, so Visual Basic writes the name chosen by ImportData back
        ' into the table: "MT940Data.sta", "CamtData.camt" or the ZIP path. Nothing comes back for
        ' unknown formats and the loop below is skipped.
        Dim arrAuszug As List(Of clAuszug) = ImportData(data, oTable.TableName)
        If arrAuszug IsNot Nothing Then
            For Each oAuszug As clAuszug In arrAuszug
                If oAuszug IsNot Nothing Then
                    For Each oTrans As clAuszug.clTransaction In oAuszug.GetTransactions
                        Dim oRow As DataRow = oTable.NewRow

                        For Each mi As MemberInfo In arrMembers


                            Dim o As Object = Nothing
                            ' Each member is read from the object of its declaring type: clAuszug
                            ' fields from the statement, clTransaction fields and properties from
                            ' the transaction line.
                            If mi.DeclaringType.Equals(GetType(clAuszug)) Then
                                o = oAuszug
                            End If
                            If mi.DeclaringType.Equals(GetType(clAuszug.clTransaction)) Then
                                o = oTrans
                            End If

                            ' CallByName reads fields and properties alike by late binding; column
                            ' name and member name are the same, which keeps this loop and
                            ' GetTableTemplate in step.
                            Dim oValue As Object = CallByName(o, mi.Name, CallType.Get)
                            oRow(mi.Name) = oValue
                        Next
                        ' An empty first text column is filled from Type unless the debug flag
                        ' switches this off; for MT940 lines Type is field 00 of the :86: text.
                        If IsEmpty(MakeText(oRow("Text1"))) Then
                            If Not IsDebugFlagTrue("MT940_DISABLE_TYPE_TO_TEXT_ASSIGNMENT", False) Then
                                oRow("Text1") = oRow("Type")
                            End If
                        End If

                        ' The hash depends on start balance, references, account, currency,
                        ' amount, both dates, code, delimiter, text and position; the file name
                        ' and statement date are not part of it.
                        oRow("HASH") = clCryptoAPI.CreateHash(oAuszug.ImportHash & oTrans.ImportHash)

                        oTable.Rows.Add(oRow)
                    Next
                End If
            Next
        End If

        Return oTable

    End Function


    ''' <summary>
    ''' Collects the public fields of clAuszug and the public fields and properties of
    ''' clTransaction. Properties of clAuszug, such as StatementFromDate, are not taken, and the
    ''' Friend field ClosingSaldo is skipped because GetFields without binding flags returns public
    ''' members only.
    ''' </summary>
    Public Shared Function GetMembers() As List(Of MemberInfo)
        Dim arrMembers As New List(Of MemberInfo)
        arrMembers.AddRange(GetType(clAuszug).GetFields)
        arrMembers.AddRange(GetType(clAuszug.clTransaction).GetFields)
        arrMembers.AddRange(GetType(clAuszug.clTransaction).GetProperties)

        ' die,  die mit attributes markiert sind, sollen 
        ' nicht mit dabei sein.
        For i As Integer = arrMembers.Count - 1 To 0 Step -1
            ' Any custom attribute, not only NoColumn, removes the member; walking the list
            ' backwards keeps the indices of the items still to be visited valid while removing.
            If arrMembers(i).GetCustomAttributes(True).Length > 0 Then
                arrMembers.RemoveAt(i)
            End If
        Next

        Return arrMembers

    End Function


    ''' <summary>
    ''' Builds an empty table whose columns are HASH followed by one column per member from
    ''' GetMembers, in that order. A member name present in both classes would make Columns.Add
    ''' throw, so names must stay unique across clAuszug and clTransaction.
    ''' </summary>
    Public Shared Function GetTableTemplate() As DataTable
        Dim oTable As New DataTable
        oTable.Columns.Add("HASH", GetType(String))

        For Each mi As MemberInfo In GetMembers()
            ' The balance and amount columns are typed Decimal and the two transaction dates Date;
            ' every other member, including StatementDate and PageNumber, gets a String column.
            If mi.Name.IsAnyOf("StartSaldo", "EndSaldo", "Value") Then
                oTable.Columns.Add(mi.Name, GetType(Decimal))
            ElseIf mi.Name.IsAnyOf("Valuta", "Date") Then
                oTable.Columns.Add(mi.Name, GetType(Date))
            Else
                oTable.Columns.Add(mi.Name, GetType(String))
            End If
        Next
        Return oTable

    End Function

#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Detects a UTF-8 byte order mark in text that was decoded byte by byte as Windows-1252, where
    ''' the three mark bytes show up as three characters; the Byte overload below tests the same
    ''' three bytes directly.
    ''' </summary>
    Private Shared Function IsUtf8WithBom(strData As String) As Boolean
        Return strData.StartsWith("ï»¿")
    End Function

    ''' <summary>
    ''' Needs an array of at least three bytes; it is only reached after the first ten bytes were
    ''' decoded.
    ''' </summary>
    Private Shared Function IsUtf8WithBom(arrData As Byte()) As Boolean
        Return (arrData(0) = &HEF AndAlso arrData(1) = &HBB AndAlso arrData(2) = &HBF)
    End Function

    ''' <summary>
    ''' Drops the three characters tested by IsUtf8WithBom(String); call it only after that test
    ''' succeeded.
    ''' </summary>
    Private Shared Function StripUtf8WithBom(strData As String) As String
        Return strData.Substring(3)
    End Function


    ''' <summary>
    ''' MT940 is recognised by a leading colon, optionally preceded by one CRLF or LF and by a byte
    ''' order mark; ":20:STARTUMS" and CRLF ":20:..." both qualify, "&lt;Document" does not.
    ''' </summary>
    Private Shared Function IsMT940Data(strData As String) As Boolean
        If IsUtf8WithBom(strData) Then
            strData = StripUtf8WithBom(strData)
        End If

        Return (strData.StartsWith(vbCrLf & ":") OrElse strData.StartsWith(vbLf & ":") OrElse strData.StartsWith(":"c))
    End Function

    ''' <summary>
    ''' Any text starting with "&lt;" counts as CAMT XML, an XML declaration included.
    ''' </summary>
    Private Shared Function IsCAMTData(strData As String) As Boolean
        Return (strData.StartsWith("<"c))
    End Function

    ''' <summary>
    ''' ZIP archives begin with the bytes "PK", which Windows-1252 decoding leaves unchanged.
    ''' </summary>
    Private Shared Function IsZIPData(strData As String) As Boolean
        Return (strData.StartsWith("PK"))
    End Function


    ''' <summary>
    ''' Recognises the format and dispatches it: MT940 goes to MT940Parse as text, CAMT XML and ZIP
    ''' archives go to CAMTParse as a list of named byte arrays. filename receives the name that
    ''' Parse stores as table name; for unknown formats, or data that is neither String nor Byte
    ''' array, it stays unchanged and Nothing is returned.
    ''' </summary>
    Private Shared Function ImportData(data As Object, ByRef filename As String) As List(Of clAuszug)

        If TypeOf (data) Is String Then
            Dim str As String = CType(data, String)
            ' A short String that does not look like MT940 is tried as a file path; the
            ' 300-character limit keeps long statement text from being treated as a path.
            If str.Length < 300 AndAlso Not IsMT940Data(str) AndAlso mdTools.FileExist(str) Then
                ' Only the first ten bytes are loaded to tell a ZIP archive from other content;
                ' anything else is reloaded as bytes and dispatched again through the Byte branch.
                Dim strHead As String = Encoding.GetEncoding("Windows-1252").GetString(mdTools.LoadFile(str, 10))
                If IsZIPData(strHead) Then
                    filename = CStr(str)
                    ' An archive with this download file name is reported as "CamtData.camt"
                    ' instead of by its path.
                    If filename.EndsWithCI("EbicsCmd.exe.down.zip") OrElse filename.EndsWithCI("EbicsCmd.exe.down") Then
                        filename = "CamtData.camt"
                    End If
                    ' Every archive entry is passed as name and bytes; CAMTParse then works
                    ' through them sorted by name.
                    Return CAMTParse(mdZipUnZip.GetZipContents(CStr(str)))
                Else
                    ' Wir haben offensichtlich bloss einen Dateinamen
                    Return ImportData(mdTools.LoadFile(str, Integer.MaxValue), filename)
                End If
            ElseIf IsMT940Data(str) Then
                filename = "MT940Data.sta"
                Return MT940Parse(CStr(str))

            ElseIf IsCAMTData(str) Then
                filename = "CamtData.camt"
                ' CAMT text is turned back into bytes with Windows-1252 so it can go through the
                ' same entry list as ZIP contents, under the fixed name "CamtData.camt".
                Return CAMTParse({New KeyValuePair(Of String, Byte())(filename, Encoding.GetEncoding("Windows-1252").GetBytes(CStr(str)))})
            Else
                ' Unknown formats are only logged; Nothing is returned below and Parse then
                ' delivers an empty table.
                mdLogger.LogError("clMT940Reader", "Unbekanntes Datenformat bei Daten " & CStr(str) & " filename=" & filename, Nothing)
            End If
        ElseIf TypeOf (data) Is Byte() Then
            Dim arr As Byte() = CType(data, Byte())
            ' Decoding as Windows-1252 maps each byte to one character; GetString with a count of
            ' ten needs an array of at least ten bytes.
            Dim sFirst10Bytes As String = Encoding.GetEncoding("Windows-1252").GetString(arr, 0, 10)
            If IsMT940Data(sFirst10Bytes) Then
                filename = "MT940Data.sta"
                ' With a byte order mark the remainder is decoded as UTF-8 after the three mark
                ' bytes; otherwise the whole array is read as Windows-1252.
                If IsUtf8WithBom(arr) Then
                    Return MT940Parse(UTF8Encoding.UTF8.GetString(arr, 3, arr.Length - 3))
                Else
                    Return MT940Parse(Encoding.GetEncoding("Windows-1252").GetString(arr))
                End If
            ElseIf IsZIPData(sFirst10Bytes) Then
                filename = "CamtData.camt"
                Return CAMTParse(mdZipUnZip.GetZipContents(New MemoryStream(arr), Nothing))
            ElseIf IsCAMTData(sFirst10Bytes) Then
                filename = "CamtData.camt"
                ' Raw CAMT bytes are passed unchanged, so the XML reader can apply the document's
                ' own encoding declaration.
                Return CAMTParse({New KeyValuePair(Of String, Byte())(filename, arr)})
            Else
                mdLogger.LogError("clMT940Reader", "Unbekanntes Datenformat bei Daten " & sFirst10Bytes & " filename=" & filename, Nothing)
            End If
        End If

        Return Nothing
    End Function
#End Region

#Region "CAMTParse"

    ''' <summary>
    ''' Parses each CAMT entry with a forward-only XmlReader, creating one clAuszug per entry and
    ''' another whenever a different statement Id appears within it. Balances are signed, credit
    ''' positive and debit negative, and a running balance per account and currency is carried
    ''' across all entries: an opening balance is compared with it once it has a value, each Ntry
    ''' adds to it, and at the end of each entry it must equal the closing balance. Mismatches throw
    ''' outside debug mode, a missing account number throws in every case.
    ''' </summary>
    Public Shared Function CAMTParse(arrData As IEnumerable(Of KeyValuePair(Of String, Byte()))) As List(Of clAuszug)
        Dim oCollection As New List(Of clAuszug)
        Dim oAuszug As clAuszug = Nothing

        ' Account number, then currency, to the running balance; Nothing means no opening balance
        ' has been taken yet for that pair. It lives for the whole call so a later entry continues
        ' where the previous one ended.
        Dim oAcctSaldo As New Dictionary(Of String, Dictionary(Of String, Decimal?))

        Dim xmlSettings As New XmlReaderSettings()
        xmlSettings.IgnoreWhitespace = True
        Dim bTrace As Boolean = mdTools.IsDebugFlagTrue("Debug_ParseCAMT", False)
        ' Entries are handled in key order so consecutive files of one account follow each other
        ' and their balances can be chained; the sequence therefore depends on how the entries are
        ' named.
        For Each kvp As KeyValuePair(Of String, Byte()) In arrData.OrderBy(Function(x) x.Key)
            Dim strKey As String = kvp.Key
            mdTracer.TraceDebug("CAMTParse Entry " & strKey)

            Using oReader As XmlReader = XmlReader.Create(New MemoryStream(kvp.Value), xmlSettings)
                oReader.MoveToContent()

                ' Every entry starts a fresh statement, even for the same account; continuity is
                ' kept in oAcctSaldo, not in the statement.
                oAuszug = New clAuszug
                oCollection.Add(oAuszug)
                oAuszug.FileName = kvp.Key

                ' Each branch below must move the reader itself, by reading content, skipping a
                ' subtree or calling Read, otherwise the loop would stay on the same node.
                Do Until oReader.EOF
                    ' Nicht alles geht bitte hier erfolgen :
                    ' Dieses ist nur ein Versuch die untergelagerten Elemente durchzugehen. 
                    ' Wenn man valide daten hat, dann und nur dann holen, die gerade interessant 
                    ' sind. Also nicht einfach lesen, sondern wie lt Xsd soll es sein. 
                    If oReader.NodeType <> XmlNodeType.Element Then
                        oReader.Read()
                        Continue Do
                    End If

                    Dim strName As String = oReader.Name

                    Select Case strName
                        '-------------------------------------------Start Group Header
                        Case "BkToCstmrAcctRpt"
                            ' camt.052 reports and camt.053 statements are told apart by their
                            ' root element; ParseNtry uses the number later. Read descends into
                            ' the element rather than skipping it.
                            oAuszug.CamtMessageType = 52
                            oReader.Read()


                        Case "BkToCstmrStmt"
                            oAuszug.CamtMessageType = 53
                            oReader.Read()

                            ' Skip -------------------
                        Case "MsgRcpt"
                            ' Ausnahmen
                            oReader.ReadOuterXml()
                        Case "ElctrncSeqNb"  ' <ElctrncSeqNb>10</ElctrncSeqNb>
                            oAuszug.ReferenceID = oReader.ReadElementContentAsString

                            '-------------------------------------------------------Statement
                        Case "Id"   ' Darauf sollte man sich nicht verlassen; alle 52 ID-records sind gleich, wenn man mehrere statements in eine Datei zusammenpresst.  macht aber eine bankseitige 53 eigentlich nie
                            ' An Id reaching this loop is taken as the statement Id, since Id
                            ' elements inside Acct are consumed by the Acct case and MsgRcpt is
                            ' skipped whole. A second, different Id in the same entry opens a new
                            ' statement under the same file name, which then takes its account and
                            ' currency from its own Acct block.
                            Dim stmtId As String = oReader.ReadElementContentAsString
                            If IsNotEmpty(oAuszug.StatementID) Then
                                If oAuszug.StatementID <> stmtId Then
                                    oAuszug = New clAuszug
                                    oCollection.Add(oAuszug)
                                    oAuszug.FileName = kvp.Key
                                End If
                            End If
                            oAuszug.StatementID = stmtId


                        Case "StmtPgntn"
                            ' PgNb and LastPgInd are read back to back: the first content call
                            ' leaves the reader on the next sibling, so LastPgInd has to follow
                            ' PgNb directly.
                            If oReader.ReadToDescendant("PgNb") Then
                                oAuszug.PageNumber = oReader.ReadElementContentAsDecimal  '<PgNb>42</PgNb>
                                oAuszug.LastPageIndicator = oReader.ReadElementContentAsBoolean  '<LastPgInd>false</LastPgInd>
                            End If

                        Case "LglSeqNb"     ' Laufnummer bei mehr als einem Staement am Tag  '<ElctrncSeqNb>........
                            oAuszug.StatementNumber = oReader.ReadElementContentAsString

                        ' The group header's CreDtTm is met first and the statement's own one
                        ' overwrites it later, so CreationTime ends up as the statement's creation
                        ' time.
                        Case "CreDtTm"     ' Erstell-DtTm vom Auszug
                            oAuszug.CreationTime = oReader.ReadElementContentAsString

                            '-----------------------------------------Account
                        Case "Acct"
                            '                    <Rpt>
                            '                        <Id>...</Id>
                            '                        <LglSeqNb>1</LglSeqNb>
                            '                        <CreDtTm>2019-10-12T04:43:59.687</CreDtTm>
                            '                        <FrDtTm>2019-10-11T06:50:00.000</FrDtTm>
                            '                        <ToDtTm>2019-10-12T06:50:00.000</ToDtTm>
                            '                        <Acct>
                            '                            <Id>
                            '                                <IBAN>...</IBAN>
                            '                            </Id>
                            '                            <Ccy>EUR</Ccy>
                            '                            <Svcr>
                            '                                <FinInstnId>
                            '                                    <BIC>BYLADEM1001</BIC>
                            '                                </FinInstnId>
                            '                            </Svcr>
                            '                        </Acct>
                            Dim path As New Stack(Of String)
                            ' Walks the whole Acct subtree up to its own end tag, so no Id inside
                            ' it reaches the statement Id case. Each start tag seen is pushed onto
                            ' path and each end tag seen pops it.
                            Dim strEndElement As String = oReader.Name
                            oReader.Read()
                            Do Until (oReader.Name = strEndElement) AndAlso oReader.NodeType = XmlNodeType.EndElement
                                If oReader.NodeType = XmlNodeType.Element Then path.Push(oReader.Name)
                                If oReader.NodeType = XmlNodeType.EndElement Then path.Pop()
                                If oReader.NodeType = XmlNodeType.Element Then


                                    Select Case oReader.Name
                                        Case "IBAN"
                                            oAuszug.AccountNo = oReader.ReadElementContentAsString

                                        Case "BIC", "BICFI"
                                            oAuszug.BankCode = oReader.ReadElementContentAsString

                                        Case "Ccy"
                                            oAuszug.Currency = oReader.ReadElementContentAsString

                                        Case "Id"
                                            ' Unterstruktur wg CAMT.xml
                                            If path.Count = 3 AndAlso path(2) = "Id" AndAlso path(1) = "Othr" Then
                                                ' Account numbers given as Othr/Id instead of IBAN:
                                                ' indexing the stack counts from its top, so the
                                                ' test asks for the current Id inside Othr inside
                                                ' the account's Id.
                                                oAuszug.AccountNo = oReader.ReadElementContentAsString
                                            End If
                                            oReader.Read()

                                        Case Else
                                            oReader.Read()
                                    End Select
                                Else
                                    oReader.Read()
                                End If

                            Loop
                            ' Without an IBAN or Othr account number the statement cannot be
                            ' linked to a running balance, so the entry is rejected here.
                            If IsEmpty(oAuszug.AccountNo) Then
                                Throw New MimevelException("Fehler in CAMT Auszug im Acct-Block: " & strKey & ": Es wurde keine Kontonummer gefunden")
                            End If
                            ' The account and currency slot is created only once; a balance left
                            ' by an earlier entry or statement is kept so the next opening balance
                            ' can be checked against it.
                            If Not oAcctSaldo.ContainsKey(oAuszug.AccountNo) Then
                                oAcctSaldo(oAuszug.AccountNo) = New Dictionary(Of String, Decimal?)
                            End If

                            ' falls mehr als eine Währung pro Auszug da ist... 
                            If Not oAcctSaldo(oAuszug.AccountNo).ContainsKey(oAuszug.Currency) Then
                                oAcctSaldo(oAuszug.AccountNo).Add(oAuszug.Currency, Nothing)
                            End If

                            '----------------------------------------------------Bal
                        Case "Bal"
                            '                    <BkToCstmrStmt>
                            '                        <GrpHdr>....
                            '                            </GrpHdr>
                            '                        <Stmt>
                            '                           <Id>...</Id>
                            '                           < LglSeqNb>269</LglSeqNb>
                            '                           <CreDtTm>2013-04-25T13:49:32</CreDtTm>
                            '                           <FrDtTm>2013-04-23T13:49:32</FrDtTm>
                            '                           <ToDtTm>2013-04-24T15:14:20</ToDtTm>
                            '                           <Acct>
                            '                              <Id>
                            '                                 <IBAN>...</IBAN>
                            '                              </Id>
                            '                              <Ccy>EUR</Ccy>
                            '                              <Svcr >
                            '                                 < FinInstnId>
                            '                                    <BIC>SPKEDE2E</BIC>
                            '                                 </FinInstnId >
                            '                              </Svcr >
                            '                           </Acct>
                            '                           <Bal>
                            '                              < Tp ><CdOrPrtry><Cd>OPBD</Cd></CdOrPrtry></Tp >
                            '                              < Amt Ccy = "EUR" >48.19</Amt>
                            '                              <CdtDbtInd>CRDT</CdtDbtInd>
                            '                              <Dt><Dt>2013-04-24</Dt></Dt>
                            '                           </Bal>
                            '                           <Bal>
                            '                              <Tp><CdOrPrtry><Cd>PRCD</Cd></CdOrPrtry></Tp>
                            '                              <Amt Ccy = "EUR" >8.19</Amt>
                            '                              <CdtDbtInd>CRDT</CdtDbtInd>
                            '                              <Dt><Dt>2013-04-24</Dt></Dt>
                            '                            </Bal>
                            '                            <Bal>
                            '                               <Tp><CdOrPrtry><Cd>CLBD</Cd></CdOrPrtry></Tp>
                            '                               <Amt Ccy = "EUR" >18.19</Amt>
                            '                               <CdtDbtInd>CRDT</CdtDbtInd>
                            '                               <Dt><Dt>2013-04-25</Dt></Dt>
                            '                           </Bal>

                            Dim oBalEntry As clBalEntry = ReadBalElement(oReader)

                            ' PRCD = Previous Closing Balance
                            If oBalEntry.CodeOrProprietary = "PRCD" OrElse (oBalEntry.CodeOrProprietary = "OPBD" AndAlso Not oAcctSaldo(oAuszug.AccountNo)(oAuszug.Currency).HasValue) Then
                                ' aus Mails geht hervor, daß MT940 den OPBD nicht garantiert, sondern nur, wenn man ihn nicht jeden tag anbietet
                                ' Eine Abfrage im Account-Block ssparte diesen OPBD daher. Damit der schließenden Abgleich funktioniert,
                                ' wird also nun der OPBD wirksam.
                                ' so werden OPBD überlesen, wenn es schon einen existiert. D.h. erster OPBD ist richtig!

                                oAuszug.StartSaldo = oBalEntry.SignFixedSaldo

                                ' This branch runs for every PRCD and for an OPBD only while the
                                ' pair has no running balance yet, so each PRCD resets the start
                                ' balance but only the first OPBD counts. StartSaldoString keeps
                                ' the number as text with two decimals.
                                oAuszug.StartSaldoString = Format(oAuszug.StartSaldo, "N2", Nothing)

                                ' The statement date is taken from the opening balance's Dt, not
                                ' from the statement header.
                                oAuszug.StatementDate = oBalEntry.StatementDate

                                ' From here the stated start balance is the reference figure the
                                ' carried running balance has to equal.
                                Dim nRunningSaldo As Decimal = oAuszug.StartSaldo

                                CheckAccountNoRead(oAuszug.AccountNo, strKey)


                                ' Prüfen, ob "erledigt"
                                If oAcctSaldo.ContainsKey(oAuszug.AccountNo) AndAlso oAcctSaldo(oAuszug.AccountNo)(oAuszug.Currency).HasValue Then
                                    ' Example: the previous entry ended at 1,250.00 and this PRCD
                                    ' says 1,250.00, so nothing happens; had it said 1,300.00, the
                                    ' message and the raw entry XML are traced and, outside debug
                                    ' mode, the message is thrown.
                                    If oAcctSaldo(oAuszug.AccountNo)(oAuszug.Currency).Value <> nRunningSaldo Then
                                        'aus feedback 17.2.2023
                                        Dim str As String = _TF("Der laufende Saldo im Konto {3} innerhalb der Datei {4} konnte nicht abgestimmt werden." & vbCrLf &
                                         "laufender Saldo Datei {0:N2}" & vbCrLf &
                                         "laufender Saldo berechnet {1:N2}" & vbCrLf &
                                         "Vortag {2:d}", nRunningSaldo.ToString("N2"), oAcctSaldo(oAuszug.AccountNo)(oAuszug.Currency).Value.ToString("N2"), oCollection(oCollection.Count - 2).StatementDate, oAuszug.AccountNo, oAuszug.FileName)
                                        mdTracer.Trace("CAMTParse", str, "")
                                        mdTracer.Trace("CAMTParse", Encoding.UTF8.GetString(kvp.Value), "")
                                        If Not DebugMode(True) Then
                                            Throw New MimevelException(str)
                                        End If
                                    End If
                                End If

                                ' The running balance is reset to the stated start balance, also
                                ' after a mismatch tolerated in debug mode, so later bookings are
                                ' summed from the bank's figure.
                                oAcctSaldo(oAuszug.AccountNo)(oAuszug.Currency) = nRunningSaldo

                            ElseIf oBalEntry.CodeOrProprietary = "CLBD" Then 'Closing Balance (Booked)
                                ' CLBD is only stored here and compared once the whole entry has
                                ' been read; any other balance code is ignored.
                                oAuszug.ClosingSaldo = oBalEntry.SignFixedSaldo
                            End If

                            '--Block
                        Case "Ntry"
                            ' Entries become CAMT-style transactions, whose text properties return
                            ' stored values instead of parsing MT940 field text. Pos is the
                            ' one-based position in the statement when the entry is added; batch
                            ' children created in ParseNtry copy it.
                            Dim oTrans As New clAuszug.clTransaction(False)
                            oAuszug.AddTransaction(oTrans)

                            oTrans.Pos = oAuszug.GetTransactions.Count

                            'Falls kein AcctNo da ist =b es immer noch den vorherigen Beleg......
                            ' Oder es und die currency sind oben noch leer 17.2.2023
                            CheckAccountNoRead(oAuszug.AccountNo, strKey)


                            ' ReadOuterXml returns the entry subtree and leaves the reader after
                            ' it, so ParseNtry reads that text with a reader of its own. The
                            ' running balance is passed ByRef straight out of the dictionary, and
                            ' Visual Basic writes the updated value back when the call returns. It
                            ' must already hold a value from a PRCD or OPBD balance, because
                            ' ParseNtry reads it through Value.
                            Dim xmlNtry As String = oReader.ReadOuterXml
                            ParseNtry(xmlNtry, oAcctSaldo(oAuszug.AccountNo)(oAuszug.Currency), oAuszug, oTrans)

                        Case "FrDtTm"   ' statement coverage from  <FrDtTm>2019-02-27T11:43:37</FrDtTm>
                            oAuszug.StatementFromDate = oReader.ReadElementContentAsDateTime

                        Case "ToDtTm"
                            ' kommt bei durchgereichten Kontoauszügen vor. Die Originalzeiten sind sehr wichtig!
                            Try
                                ' Some passed-through statements write the end of day as 24:00:00,
                                ' which the reader's date-time conversion rejects. The handler
                                ' then takes the quoted value from the inner exception message and
                                ' stores its yyyy-MM-dd part as StatementDate, not
                                ' StatementToDate; e.g. '2019-10-12T24:00:00' gives 2019-10-12.
                                ' Every other failure here is swallowed as well.
                                oAuszug.StatementToDate = oReader.ReadElementContentAsDateTime
                            Catch ex As Exception
                                If ex.InnerException IsNot Nothing Then
                                    If ex.InnerException.Message.Contains("24:00:00") Then
                                        ' they used illegal xml time expression, although defined as date!!!! I parse it manually
                                        Dim arrX As String() = ex.InnerException.Message.Split(New String() {"'"}, StringSplitOptions.RemoveEmptyEntries)
                                        Dim str As String = arrX.FirstOrDefault(Function(t) t.Contains("24:00:00"))
                                        If IsNotEmpty(str) Then
                                            Try
                                                oAuszug.StatementDate = Date.ParseExact(str.Substring(0, 10), "yyyy-MM-dd", Nothing)
                                            Catch ex2 As Exception
                                                mdLogger.SilentlyIgnoreException(ex2)
                                            End Try
                                        End If
                                    End If
                                End If
                            End Try

                        Case Else
                            ' ingnore currently unimplemented elements
                            oReader.Read()
                    End Select

                Loop
            End Using
            ' With the Debug_ParseCAMT flag only the last statement of the entry is traced.
            If bTrace Then
                mdTracer.Trace("CAMTParse", oAuszug.DebugText, "")
            End If
            ' The final check covers the last statement of the entry only. Without a CLBD balance
            ' ClosingSaldo stays 0, so the check fails unless the running balance is 0 too.
            ' Example: PRCD 100.00 CRDT, bookings 20.00 CRDT and 5.50 DBIT give 114.50, which has
            ' to equal the CLBD amount.
            CheckAccountNoRead(oAuszug.AccountNo, strKey)

            ' prüfung 
            If oAcctSaldo(oAuszug.AccountNo)(oAuszug.Currency).HasValue AndAlso
             oAcctSaldo(oAuszug.AccountNo)(oAuszug.Currency).Value <> oAuszug.ClosingSaldo Then
                ' The date shown in this message comes from the current statement, the last one in
                ' the collection.
                Dim strMsg As String = _TF("Der laufende Saldo im Konto {3} innerhalb der Datei {4} konnte nicht abgestimmt werden." & vbCrLf &
                 "Schlusssaldo der Datei {0:N2}" & vbCrLf &
                 "laufender Saldo berechnet {1:N2}" & vbCrLf &
                 "Vortag {2:d}", oAuszug.ClosingSaldo.ToString("N2"), oAcctSaldo(oAuszug.AccountNo)(oAuszug.Currency).Value.ToString("N2"), oCollection(oCollection.Count - 1).StatementDate, oAuszug.AccountNo, oAuszug.FileName)
                mdTracer.Trace("CAMTParse", strMsg, "")
                mdTracer.Trace("CAMTParse", Encoding.UTF8.GetString(kvp.Value), "")
                If Not DebugMode(True) Then
                    Throw New MimevelException(strMsg)
                End If
            End If
        Next
        Return oCollection

    End Function

    ''' <summary>
    ''' Guards each use of the account number as a dictionary key; the entry name only appears in
    ''' the message.
    ''' </summary>
    Private Shared Sub CheckAccountNoRead(accountNo As String, strZipContentsEntryName As String)
        If IsEmpty(accountNo) Then
            Throw New MimevelException("Fehler in Auszug " & strZipContentsEntryName & ": Kontonummer darf nicht leer sein/wurde nicht gelesen")
        End If
    End Sub

    ''' <summary>
    ''' Expects the reader on a Bal start tag and reads until the matching end tag, leaving the
    ''' reader there. Fields not found keep their defaults: Nothing, 0, False or Date.MinValue.
    ''' </summary>
    Private Shared Function ReadBalElement(oReader As XmlReader) As clBalEntry
        Dim strEndElement As String = oReader.Name
        Dim oBalEntry As New clBalEntry

        Do Until oReader.Name = strEndElement AndAlso oReader.NodeType = XmlNodeType.EndElement
            If oReader.NodeType <> XmlNodeType.Element Then
                oReader.Read()
                Continue Do
            End If

            Select Case oReader.Name
                Case "CdOrPrtry" '<CdOrPrtry><Cd>OPBD</Cd></CdOrPrtry>
                    ' Inside Tp, ReadToDescendant reaches the Cd below CdOrPrtry, such as OPBD,
                    ' PRCD or CLBD.
                    If oReader.ReadToDescendant("Cd") Then
                        oBalEntry.CodeOrProprietary = oReader.ReadElementContentAsString
                    End If

                Case "Amt"  '<Amt Ccy="USD">19436.16</Amt>
                    ' The Ccy attribute is read before the content call, which moves the reader
                    ' past the element.
                    oBalEntry.Currency = oReader.GetAttribute("Ccy")
                    oBalEntry.StatementSaldo = oReader.ReadElementContentAsDecimal

                Case "CdtDbtInd" '<CdtDbtInd>CRDT</CdtDbtInd>
                    ' The sign is applied from the amount already read, so Amt must precede
                    ' CdtDbtInd, as the CAMT schema orders them. Example: Amt 48.19 with DBIT
                    ' gives SignFixedSaldo -48.19.
                    Dim strCD As String = oReader.ReadElementContentAsString
                    oBalEntry.IsCreditor = (strCD = "CRDT")
                    oBalEntry.SignFixedSaldo = If(oBalEntry.IsCreditor, oBalEntry.StatementSaldo, -oBalEntry.StatementSaldo)

                Case "Dt"
                    'Datum es kann aber evtl. einer fehlen.........prüfen
                    oReader.ReadStartElement("Dt")
                    ' After stepping into the outer Dt the inner element's text is read; an empty
                    ' value keeps StatementDate at Date.MinValue.
                    Dim statementDate As String = oReader.ReadElementContentAsString
                    If IsNotEmpty(statementDate) Then oBalEntry.StatementDate = MakeDate(statementDate, Nothing)

                Case "DtTm"  ' ignoring optional time, as we don't process it further
                    oReader.ReadStartElement("Dt")
                    Dim statementDateTime As String = oReader.ReadElementContentAsString
                    ' Only the date part is kept; the time is dropped.
                    If IsNotEmpty(statementDateTime) Then oBalEntry.StatementDate = MakeDate(statementDateTime, Nothing).Date

                Case Else
                    oReader.Read()
            End Select
        Loop
        Return oBalEntry

    End Function

    ''' <summary>
    ''' One Bal block: balance code, date, unsigned amount, credit flag, amount with the sign
    ''' applied, and currency.
    ''' </summary>
    Private Class clBalEntry
        Public CodeOrProprietary As String

        Public StatementDate As Date

        Public StatementSaldo As Decimal

        Public IsCreditor As Boolean

        Public SignFixedSaldo As Decimal
        Public Currency As String

    End Class
    ''' <summary>
    ''' Parses one Ntry element. For a plain entry the amount, signed by CdtDbtInd, is added to the
    ''' running balance and becomes the transaction's EndSaldo. When the entry holds more than one
    ''' TxDtls after a Btch, its transaction becomes the collector and each TxDtls gets a child
    ''' transaction with the parent's Pos, dates and a ParentID; a child's EndSaldo is the balance
    ''' before the entry plus the detail amounts so far. The ByRef running balance is updated once,
    ''' after the whole entry has been read.
    ''' </summary>
    Private Shared Sub ParseNtry(strXML As String, ByRef nRunningSaldo As Decimal?, oAuszug As clAuszug, oTrans As clAuszug.clTransaction)
        '=======================================
        '       debug ntry start
        '==========================================
        Dim nFirstLineSaldo As Decimal? = Nothing
        ' The collector of a batch; once set, each detail amount takes its sign and is added to
        ' nCorrectionSaldo.
        Dim oSammler As clAuszug.clTransaction = Nothing

        ' Sum of the signed detail amounts read so far; it feeds the children's EndSaldo and, when
        ' no entry amount was signed, is added to the balance if positive.
        Dim nCorrectionSaldo As Decimal = 0   ' for sammler
        'auch schauen, ob alle zusammen das korrekte Ergebnis ergeben 

        '===========================================
        '       debug ntry end
        '============================================

        Dim xmlSettings As New XmlReaderSettings()
        xmlSettings.IgnoreWhitespace = True
        ' The entry text came back from ReadOuterXml as a string, so it is encoded as UTF-8 bytes
        ' for the new reader.
        Using oReader As XmlReader = XmlReader.Create(New MemoryStream(UTF8Encoding.UTF8.GetBytes(strXML)), xmlSettings)

            Do While Not oReader.EOF

                ' Tested before the element filter because it reacts to an end tag: when a detail
                ' block closes, the child just filled gets its EndSaldo. Example: balance
                ' 1,000.00, batch -300.00 with details 100.00 and 200.00; the children end at
                ' 900.00 and 700.00.
                If oReader.NodeType = XmlNodeType.EndElement AndAlso oReader.Name = "TxDtls" AndAlso oSammler IsNot Nothing Then
                    oTrans.EndSaldo = nRunningSaldo.Value + nCorrectionSaldo
                End If

                If oReader.NodeType <> XmlNodeType.Element Then
                    oReader.Read()
                    Continue Do

                End If

                Dim strName As String = oReader.Name

                Select Case strName

                    Case "Amt"
                        ' In a camt.052 report an Amt three levels below Ntry, met after the value
                        ' is already set, is stepped into instead of read, so it does not
                        ' overwrite the entry amount.
                        If oAuszug.CamtMessageType = 52 AndAlso oTrans.Value <> 0 AndAlso oReader.Depth = 3 Then
                            ' alles andere habn wir auch hier irgendwie.  
                            oReader.Read()   '<EqvtAmt><Amt Ccy="USD">158996.88</Amt>  skippen wir da.
                            Continue Do
                        End If

                        ' Amounts arrive unsigned. A plain entry gets its sign at CdtDbtInd; a
                        ' batch detail takes the collector's sign at once and joins the detail
                        ' sum. Example: collector -300.00, detail 100.00 becomes -100.00.
                        oTrans.TransactionCurrency = oReader.GetAttribute("Ccy")
                        Dim d As Decimal = oReader.ReadElementContentAsDecimal
                        oTrans.Value = d

                        If oSammler IsNot Nothing Then
                            ' <CdtDbtInd>DBIT</CdtDbtInd>  Loop until end
                            oTrans.Value = SetSign(oTrans.Value, Math.Sign(oSammler.Value))
                            nCorrectionSaldo += oTrans.Value
                        End If

                    Case "CdtDbtInd"

                        ' Debits become negative. For a plain entry each CdtDbtInd copies the
                        ' current value into nFirstLineSaldo, so the last one wins; inside a batch
                        ' the first one, from the entry itself, is kept and later ones only set
                        ' the detail's sign.
                        Dim strCD As String = oReader.ReadElementContentAsString
                        If strCD = "DBIT" Then
                            oTrans.Value = SetSign(oTrans.Value, -1)
                        End If
                        ' Feldoperation
                        ' der Saldo geht ja von Beginn an. 
                        ' Wir können bei MT-Basis am Ende nach LastValue überprüfen. 
                        If nFirstLineSaldo Is Nothing Then
                            nFirstLineSaldo = oTrans.Value
                        Else
                            If oSammler IsNot Nothing Then
                                Continue Do '<BkTxCd>  skippen wir da.
                            End If
                            nFirstLineSaldo = oTrans.Value
                        End If

                    Case "BookgDt"   '<Dt>2020-01-30</Dt>. 
                        ' ReadDate steps into BookgDt and reads its Dt or DtTm child; without one
                        ' the date stays unset.
                        Dim d As Date? = ReadDate(oReader)
                        If d IsNot Nothing Then
                            oTrans.Date = d.Value
                        End If

                    ' These blocks carry their own Amt and CdtDbtInd elements, which would
                    ' otherwise overwrite the entry amount and sign; Skip passes over the whole
                    ' subtree.
                    Case "Avlbty", "Chrgs", "Intrst"
                        ' Skip -------------------
                        oReader.Skip()

                    ' A plain entry skips the detail amounts for the same reason; inside a batch
                    ' the reader steps into AmtDtls so its Amt elements reach the Amt case as
                    ' detail amounts.
                    Case "AmtDtls"
                        If oSammler Is Nothing Then
                            oReader.Skip()
                        Else
                            ' Fälle enthaltend AcctSvcrRef und AmtDtls // hier nur unbekanntes Detail
                            ' 70.Tag wurde oben bereits erfasst, sonst unbekanntes Feld
                            ' reader skippt oben sowieso alles bis zum ende, das hier sollte also dann (hoffentlich) nie mehr erreicht werden
                            oReader.Read()
                        End If


                    ' Same as the booking date, filling Valuta.
                    Case "ValDt"
                        Dim d As Date? = ReadDate(oReader)
                        If d IsNot Nothing Then
                            oTrans.Valuta = d.Value
                        End If

                    Case "AcctSvcrRef"    ' Steht vor dem Datum 61 
                        ' The bank's reference becomes the transaction ID, which batch children
                        ' later take over as ParentID.
                        oTrans.ID = oReader.ReadElementContentAsString

                    Case "BkTxCd"
                        '<BkTxCd>
                        '    <Domn>
                        '        <Cd>PMNT</Cd>
                        '        <Fmly>
                        '            <Cd>CCRD</Cd>
                        '            <SubFmlyCd>MCRD</SubFmlyCd>
                        '        </Fmly>
                        '    </Domn>
                        '</BkTxCd>
                        oReader.ReadStartElement("BkTxCd")
                        ' goes only 1 level down!
                        If oReader.ReadToDescendant("Cd") Then
                            ' ReadStartElement leaves the reader on Domn, and ReadToDescendant
                            ' then finds the first Cd below it, the domain code such as PMNT; the
                            ' family codes after it fall through the main loop, while a Prtry next
                            ' to Domn reaches the Prtry case.
                            oTrans.BankTransactionCode = oReader.ReadElementContentAsString
                        End If

                    Case "NtryRef"     ' Steht vor dem Datum 61 
                        ' Reference is the last fallback for a batch child's ParentID.
                        oTrans.Reference = oReader.ReadElementContentAsString

                    Case "Btch"
                        ' The forward-only reader cannot look ahead, so the whole entry text is
                        ' loaded into an XmlDocument to count its TxDtls elements before deciding
                        ' how to treat the batch.
                        Dim xmlDocument As XmlDocument = New XmlDocument()
                        xmlDocument.LoadXml(strXML)
                        Dim cnt As Integer = xmlDocument.GetElementsByTagName("TxDtls").Count
                        ' With at most one detail the batch stays one transaction. MsgId and
                        ' PmtInfId, each only when present exactly once, go to EndToEndID,
                        ' PmtInfId winning when both exist.
                        If cnt <= 1 Then
                            ' the info can be lost  schon geprüft... schaden MT940 cnt > 1
                            If xmlDocument.GetElementsByTagName("MsgId").Count = 1 Then
                                ' Das ist dann identisch zu allen anderen.  
                                oTrans.EndToEndID = xmlDocument.GetElementsByTagName("MsgId")(0).InnerText
                            End If
                            If xmlDocument.GetElementsByTagName("PmtInfId").Count = 1 Then
                                ' Das ist dann identisch zu allen anderen.  
                                oTrans.EndToEndID = xmlDocument.GetElementsByTagName("PmtInfId")(0).InnerText
                            End If

                            ' NbOfTxs only adds a note to the text: 1 gives "Sammelauftrag", 12
                            ' gives "Sammelauftrag (12 Posten)"; without it a note without count
                            ' is added.
                            If xmlDocument.GetElementsByTagName("NbOfTxs").Count = 1 Then
                                Dim lng As Integer = MakeInt(xmlDocument.GetElementsByTagName("NbOfTxs")(0).InnerText)
                                If lng = 1 Then
                                    oTrans.AddData("Sammelauftrag")
                                Else
                                    oTrans.AddData($"Sammelauftrag ({lng} Posten)")
                                End If
                            Else
                                oTrans.AddData($"Sammelauftrag ohne weitere Info")
                            End If

                        Else
                            '<Btch><NbOfTxs>1368</NbOfTxs></Btch><TxDtls>
                            oTrans.AddData($"Sammelauftrag ({cnt} Posten, Einzelposten vorhanden)")
                            ' With several details the entry becomes the collector. Its children
                            ' need a ParentID from the collector's ID or Reference, so a collector
                            ' with none of ParentID, ID and Reference is rejected.
                            oTrans.Sammler = True
                            If IsEmpty(oTrans.ParentID) AndAlso IsEmpty(oTrans.ID) AndAlso IsEmpty(oTrans.Reference) Then
                                Throw New MimevelException(_T("", Nothing))
                            End If
                            oSammler = oTrans
                            ' When no CdtDbtInd came before Btch, the negated entry value becomes
                            ' the balance change.
                            If nFirstLineSaldo Is Nothing Then
                                nFirstLineSaldo = -oTrans.Value       ' will be stuerned..
                            End If
                        End If
                        '---------------- Skip -------------------
                        oReader.Skip()

                    Case "TxDtls"
                        ' Once a collector exists, each TxDtls opens a new child transaction. The
                        ' first child takes the collector's ID as ParentID, falling back to its
                        ' Reference; a later child takes the ParentID of the child before it, so
                        ' all children of one batch share it. Pos and both dates are copied the
                        ' same way; for a plain entry the details fill the entry's own
                        ' transaction.
                        Dim oOldTrans As clAuszug.clTransaction = Nothing
                        If oTrans.Sammler OrElse oSammler IsNot Nothing Then
                            oOldTrans = oTrans
                            ' neu ntry anlegen
                            oTrans = New clAuszug.clTransaction(False)
                            oAuszug.AddTransaction(oTrans)
                            oTrans.Pos = oOldTrans.Pos
                            oTrans.ParentID = Coalesce(oOldTrans.ParentID, oOldTrans.ID, oSammler?.ID, oSammler?.Reference)
                            If IsEmpty(oTrans.ParentID) Then
                                ' A child without any parent reference would lose its link to the
                                ' batch, so it is rejected.
                                Throw New MimevelException(_T("", Nothing))
                            End If

                            oTrans.Date = oOldTrans.Date
                            oTrans.Valuta = oOldTrans.Valuta
                        End If

                        '---------------- Skip -------------------
                        oReader.Read()

                    Case "Ustrd"
                        ' Each non-empty unstructured remittance line is appended through AddData.
                        Dim str As String = oReader.ReadElementContentAsString
                        If IsNotEmpty(str) Then
                            oTrans.AddData(str)
                        End If

                    Case "EndToEndId"        ' <EndToEndId>EURBERHL</EndToEndId>
                        ' The setter drops placeholders such as "NOTPROVIDED".
                        oTrans.EndToEndID = oReader.ReadElementContentAsString

                    Case "Prtry"
                        ' do not enter to this level.
                        ' problem ist, dass mehrere Prtry in einem Zweig lt xxsd sind .  Recipient! OrgId, PrvtId und {drugendwas.xsd}
                        ' Prtry kommt einzeln nur bei {drugendwas.xsd} vor.  Prüfen!
                        If oReader.ReadToDescendant("Cd") Then
                            ' Only the part after the first "+" is kept as TextCode, e.g.
                            ' "NTRF+166+931" gives "166"; a code without "+" is kept whole.
                            Dim trxCode As String = oReader.ReadElementContentAsString
                            If IsNotEmpty(trxCode) Then
                                If trxCode.Contains("+") Then
                                    trxCode = trxCode.Split("+"c)(1)
                                End If
                                oTrans.TextCode = trxCode
                            End If

                        End If


                    Case "Cdtr", "Dbtr"    '<Cdtr><Nm>Tester</Nm><PstlAdr>
                        ' Recipient names the counterparty as seen from the statement's account:
                        ' for an incoming amount (Value > 0) the Dbtr name goes to Recipient and
                        ' the Cdtr name to Sender, for an outgoing or zero amount the other way
                        ' round. This needs Value already signed, which the CdtDbtInd before the
                        ' related parties provides.
                        Dim NmToRead As Boolean = oReader.Name.Contains(If(oTrans.Value > 0, "Dbtr", "Cdtr"))
                        If oReader.ReadToDescendant("Nm") Then   ' schlägt zulezt fehl. Das wäre bei Multi Levels interessant ->  oReader.ReadToFollowing(strNmSearch)
                            If NmToRead Then
                                oTrans.Recipient = oReader.ReadElementContentAsString
                            Else
                                oTrans.Sender = oReader.ReadElementContentAsString
                            End If
                        End If


                    Case "UltmtCdtr", "UltmtDbtr"    '<Cdtr><Nm>Tester</Nm><PstlAdr>
                        ' The same rule fills Recipient2 and Sender2 from the ultimate parties;
                        ' "UltmtDbtr" contains "Dbtr", so the name test works unchanged.
                        Dim NmToRead As Boolean = oReader.Name.Contains(If(oTrans.Value > 0, "Dbtr", "Cdtr"))
                        If oReader.ReadToDescendant("Nm") Then   ' schlägt zulezt fehl. Das wäre bei Multi Levels interessant ->  oReader.ReadToFollowing(strNmSearch)
                            If NmToRead Then
                                oTrans.Recipient2 = oReader.ReadElementContentAsString
                            Else
                                oTrans.Sender2 = oReader.ReadElementContentAsString
                            End If
                        End If

                    Case "CdtrAcct", "DbtrAcct"
                        ' Account numbers follow the same rule, but only an IBAN is read; an
                        ' account given otherwise is not taken over.
                        Dim AcctNoToRead As Boolean = oReader.Name.Contains(If(oTrans.Value > 0, "Dbtr", "Cdtr"))
                        If oReader.ReadToDescendant("IBAN") Then
                            If AcctNoToRead Then
                                oTrans.RecipientAccountNo = oReader.ReadElementContentAsString
                            Else
                                oTrans.SenderAccountNo = oReader.ReadElementContentAsString
                            End If
                        End If

                    Case "CdtrAgt"   '<CdtrAgt><FinInstnId><BIC>CECBESB1XXX</BIC>
                        ' Agent BICs follow the counterparty rule as well: for incoming money the
                        ' creditor's agent is the statement's own bank and goes to SenderBankCode.
                        If oReader.ReadToDescendant("BIC") Then
                            If oTrans.Value > 0 Then
                                oTrans.SenderBankCode = oReader.ReadElementContentAsString
                            Else
                                oTrans.RecipientBankCode = oReader.ReadElementContentAsString
                            End If
                        End If


                    Case "DbtrAgt"   '<DbtrAgt><FinInstnId><BIC>CECBESB1XXX</BIC>
                        ' Mirror of the creditor agent: for incoming money the debtor's agent is
                        ' the counterparty's bank.
                        If oReader.ReadToDescendant("BIC") Then

                            If oTrans.Value > 0 Then
                                oTrans.RecipientBankCode = oReader.ReadElementContentAsString
                            Else
                                oTrans.SenderBankCode = oReader.ReadElementContentAsString
                            End If
                        End If

                    Case "RtrInf"
                        ' The return reason code goes to TextCode2.
                        If oReader.ReadToDescendant("Rsn") AndAlso oReader.ReadToDescendant("Cd") Then
                            oTrans.TextCode2 = oReader.ReadElementContentAsString
                        End If

                        ' When the counterparty account turned out to be the statement's own
                        ' account, the three name and account pairs are swapped so Recipient names
                        ' the other side again. The lambda takes ByRef parameters, so the
                        ' properties are written back through their setters, which filters
                        ' Recipient and Recipient2 once more.
                        If oTrans.RecipientAccountNo = oAuszug.AccountNo Then
                            Dim swap = Sub(ByRef x1 As String, ByRef x2 As String)
                                           Dim strTemp As String = x2
                                           x2 = x1
                                           x1 = strTemp
                                       End Sub
                            swap(oTrans.Recipient, oTrans.Sender)
                            swap(oTrans.Recipient2, oTrans.Sender2)
                            swap(oTrans.RecipientAccountNo, oTrans.SenderAccountNo)
                        End If

                    Case Else
                        ' ingnore currently unimplemented elements
                        oReader.Read()
                End Select

            Loop

        End Using


        ' The entry changes the running balance once: by the signed entry amount when one was
        ' seen, otherwise by the detail sum only if it is positive. The collector, or else the
        ' plain transaction, gets the new balance as EndSaldo. Example: 1,000.00 and a 300.00
        ' debit give 700.00.
        If nFirstLineSaldo IsNot Nothing Then
            nRunningSaldo += nFirstLineSaldo
        Else
            If nCorrectionSaldo > 0 Then
                nRunningSaldo += nCorrectionSaldo
            End If
        End If
        If oSammler IsNot Nothing Then
            oSammler.EndSaldo = nRunningSaldo.Value
        Else
            oTrans.EndSaldo = nRunningSaldo.Value
        End If
    End Sub

    ''' <summary>
    ''' Expects the reader on a date container such as BookgDt; one Read moves to its first child
    ''' and only a Dt or DtTm child is parsed, keeping the date part. On any other child Nothing is
    ''' returned and the reader stays there.
    ''' </summary>
    Private Shared Function ReadDate(oReader As XmlReader) As Date?
        ' in camt with xml 5 the DT is an optional date time!
        oReader.Read()
        If oReader.Name.IsAnyOf("Dt", "DtTm") Then
            Dim d As Date? = MakeDateNullable(oReader.ReadElementContentAsString, Nothing)
            If d IsNot Nothing Then
                d = d.Value.Date
            End If
            Return d
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns value with the sign of sign: SetSign(100, -1) is -100, SetSign(-100, -1) stays -100,
    ''' SetSign(-100, 1) is 100, and 0 stays 0.
    ''' </summary>
    Private Shared Function SetSign(value As Decimal, sign As Integer) As Decimal
        If Math.Sign(value) = Math.Sign(sign) Then
            Return value
        Else
            Return -value
        End If
    End Function

    ''' <summary>
    ''' Parses MT940 line by line. A :20: opens a statement, :25: and :60F:/:60M: give account,
    ''' currency, date and opening balance, each :61: adds a transaction whose signed amount moves
    ''' the account's running balance, and :86: text plus any continuation lines are appended to the
    ''' current transaction. No check against the closing balance is made.
    ''' </summary>
    Private Shared Function MT940Parse(strData As String) As List(Of clAuszug)
        ' Lines must be separated by CRLF; text with bare LF stays a single line.
        Dim arr As String() = Split(strData, vbCrLf, -1, CompareMethod.Binary)

        Dim oCollection As New List(Of clAuszug)
        Dim oAuszug As clAuszug = Nothing
        Dim oTrans As clAuszug.clTransaction = Nothing

        ' Account number to running balance; while it is Nothing, :61: lines leave it untouched.
        Dim oAcctSaldo As New Dictionary(Of String, Decimal?)

        For Each strLine As String In arr
            ' Only these tags start a field; :21: and :28: are recognised but ignored, so they are
            ' not appended as text. Lines with any other tag fall to the continuation branch at
            ' the end.
            If strLine.Match("^:(20|21|25|28|28C|60F|60M|61|61R|86|86E|62F|62M):").Success Then
                ' Splitting into at most three parts keeps colons inside the value:
                ' ":61:2301020102D12,00NTRF" gives "", "61" and the rest.
                Dim arrX As String() = Split(strLine, ":", 3, CompareMethod.Text)
                Dim strType As String = arrX(1)
                Dim strText As String = arrX(2)
                Select Case strType
                    Case "20"
                        ' A :20: repeating the current reference right after a transaction with
                        ' TextCode 999 continues the current statement instead of opening a new
                        ' one.
                        If oTrans?.TextCode = "999" AndAlso oAuszug?.ReferenceID = strText Then
                            ' do nothing. Wir hatten schon mehrere Fälle, daß 940 einfach mal 20 und 28C wiederholt
                            ' das ist dann mahnung aus BVR Bericht vom 28.7.
                        Else
                            oAuszug = New clAuszug
                            oCollection.Add(oAuszug)

                            oAuszug.ReferenceID = strText
                        End If

                    Case "25"
                        ' Remove possible leading part to handle iban: "//AT..." with double slash
                        If strText.StartsWith("//AT") Then
                            ' Example: "//AT12345" leaves "12345".
                            strText = strText.Substring(4)
                        End If
                        ' Bank code and account are separated by "/", leading zeros are dropped
                        ' and a trailing EUR, CHF or USD is cut off: "10020030/0001234567EUR"
                        ' gives BankCode "10020030" and AccountNo "1234567". A third part after
                        ' another "/" becomes the currency; without "/" the whole text is the
                        ' account.
                        Dim arrY As String() = Split(strText, "/", -1, CompareMethod.Text)
                        If arrY.Length >= 2 Then
                            oAuszug.BankCode = arrY(0)
                            oAuszug.AccountNo = arrY(1).TrimStart("0"c)
                        Else
                            oAuszug.BankCode = ""
                            oAuszug.AccountNo = arrY(0).TrimStart("0"c)
                        End If
                        If IsNotEmpty(oAuszug.AccountNo) Then
                            If oAuszug.AccountNo.EndsWith("EUR") OrElse oAuszug.AccountNo.EndsWith("CHF") OrElse oAuszug.AccountNo.EndsWith("USD") Then
                                oAuszug.AccountNo = oAuszug.AccountNo.Left(oAuszug.AccountNo.Length - 3)
                            ElseIf arrY.Length > 2 Then
                                oAuszug.Currency = arrY(2)
                            End If

                            ' A new account starts at Nothing so its bookings are not summed
                            ' before an opening balance; a known account keeps its balance until
                            ' the next :60F: or :60M: overwrites it.
                            If Not oAcctSaldo.ContainsKey(oAuszug.AccountNo) Then
                                oAcctSaldo(oAuszug.AccountNo) = Nothing  ' um den ersten OPBD lesen zu können
                            End If
                        End If

                    Case "28C"
                        oAuszug.StatementID = strText

                    Case "60F", "60M"
                        ' Layout is mark, YYMMDD date, three-letter currency, then the amount:
                        ' "C230131EUR1234,56" gives currency EUR, date 2023-01-31 and "+1234,56"
                        ' for MakeDecimalGerman; a leading D gives "-". Years are taken as 20YY.
                        oAuszug.Currency = Mid(strText, 8, 3)
                        oAuszug.StatementDate = DateSerial(2000 + CInt(Mid(strText, 2, 2)), CInt(Mid(strText, 4, 2)), CInt(Mid(strText, 6, 2)))
                        ' Without an amount, StartSaldo and the running balance keep their
                        ' previous values.
                        If strText.Length > 10 Then
                            oAuszug.StartSaldo = MakeDecimalGerman(If(strText.StartsWith("D"c), "-", "+") & strText.Substring(10))
                            oAuszug.StartSaldoString = oAuszug.StartSaldo.ToString("N2")
                            oAcctSaldo(oAuszug.AccountNo) = oAuszug.StartSaldo
                        End If

                    Case "61"
                        ' Empty :61: lines create no transaction.
                        If String.IsNullOrEmpty(strText) Then Continue For

                        ' MT940-style lines take their text fields from the :86: text. Pos is
                        ' one-based; the first six characters are the value date YYMMDD.
                        oTrans = New clAuszug.clTransaction(True)
                        oAuszug.AddTransaction(oTrans)

                        oTrans.Pos = oAuszug.GetTransactions.Count
                        oTrans.Valuta = DateSerial(2000 + CInt(Left(strText, 2)), CInt(Mid(strText, 3, 2)), CInt(Mid(strText, 5, 2)))

                        'Date
                        Dim i As Integer = 7
                        ' An optional entry date MMDD follows; its year comes from the value date
                        ' and moves by one when the two are over 300 days apart. Example: value
                        ' date 231231 and entry date 0102 first give 2023-01-02, 363 days earlier,
                        ' so it becomes 2024-01-02. Without an entry date the statement date is
                        ' used if known.
                        If IsNumeric(Mid(strText, i, 1)) Then
                            oTrans.Date = DateSerial(Year(oTrans.Valuta), CInt(Mid(strText, i, 2)), CInt(Mid(strText, i + 2, 2)))
                            If oTrans.Date - oTrans.Valuta > TimeSpan.FromDays(300) Then
                                oTrans.Date = oTrans.Date.AddYears(-1)
                            End If
                            If oTrans.Valuta - oTrans.Date > TimeSpan.FromDays(300) Then
                                oTrans.Date = oTrans.Date.AddYears(1)
                            End If

                            i += 4
                        Else
                            If oAuszug.StatementDate > Date.MinValue Then
                                oTrans.Date = oAuszug.StatementDate
                            End If
                        End If

                        ' The mark sets a factor of 1 or -1 that the amount is multiplied with
                        ' later; the reversal marks RC and RD have the opposite sign of C and D.
                        ' Example: in "2301020102D1234,56NTRF" the D at position 11 gives -1.
                        If Mid(strText, i, 1) = "C" Then
                            oTrans.Value = 1
                            i += 1
                        ElseIf Mid(strText, i, 1) = "D" Then
                            oTrans.Value = -1
                            i += 1
                        ElseIf Mid(strText, i, 2) = "RC" Then
                            oTrans.Value = -1
                            i += 2
                        ElseIf Mid(strText, i, 2) = "RD" Then
                            oTrans.Value = 1
                            i += 2
                        End If

                        ' A non-digit here is a single code letter between mark and amount, which
                        ' is passed over.
                        If Not IsNumeric(Mid(strText, i, 1)) Then
                            i += 1
                        End If

                        ' The amount ends where the type code starts: at the first N after it, or
                        ' at an F that comes before that N. With no N at all the end is the first
                        ' character that is neither digit nor comma. Example:
                        ' "2301020102D1234,56NTRF" finds N at 19, so the amount is characters 12
                        ' to 18, "1234,56", times -1.
                        Dim n As Integer = InStr(i, strText, "N")
                        Dim f As Integer = InStr(i, strText, "F")
                        If 0 < f AndAlso f < n Then
                            n = f
                        End If

                        If n <= 0 Then
                            For n = i To Len(strText)
                                If "0123456789,".Contains(Mid(strText, n, Integer.MaxValue)(0)) = False Then
                                    Exit For
                                End If
                            Next
                        End If

                        oTrans.Value *= MakeDecimalGerman(Mid(strText, i, n - i))

                        ' Only after an opening balance is the amount added and the new balance
                        ' stored as EndSaldo; before that EndSaldo stays 0.
                        If oAcctSaldo(oAuszug.AccountNo) IsNot Nothing Then
                            oAcctSaldo(oAuszug.AccountNo) += oTrans.Value
                            oTrans.EndSaldo = oAcctSaldo(oAuszug.AccountNo).Value
                        End If

                    Case "61R"  ' Storno MT940 - change sign on corresponding line
                        If String.IsNullOrEmpty(strText) Then Continue For

                        ' A :61R: line points back at an earlier transaction: eight digits from
                        ' position 7 give its one-based position. That transaction becomes current
                        ' and Extended, so the continuation lines that follow are re-prefixed and
                        ' added to it; non-numeric or too large positions are ignored.
                        Dim i As Integer = 7
                        If Not IsNumeric(Mid(strText, i, 8)) Then Continue For
                        Dim nPos As Integer = MakeInt(Mid(strText, i, 8))
                        If nPos > oAuszug.GetTransactions.Count Then Continue For
                        oTrans = oAuszug.GetTransactions(nPos - 1)
                        oTrans.Extended = True

                    Case "86"   ' Ext Data
                        ' :86: text without a preceding :61: is dropped.
                        If oTrans Is Nothing Then Continue For
                        Dim i As Integer = 0

                        ' Text starting with "/" gets TextCode 999 and delimiter "?" unless
                        ' already set, and only the slash is dropped. Otherwise the first three
                        ' characters are TextCode, the fourth the delimiter and the rest is
                        ' stored; for code 999 a delimiter other than "?" becomes "~", which makes
                        ' AddData cut the text into fields. Example: "166?00GUTSCHRIFT?20Rechnung
                        ' 1" gives TextCode "166", delimiter "?" and text "00GUTSCHRIFT?20Rechnung
                        ' 1".
                        If strText.StartsWith("/"c) Then
                            If IsEmpty(oTrans.TextCode) Then
                                oTrans.TextCode = "999"
                            End If
                            If IsEmpty(oTrans.Delimiter) Then
                                oTrans.Delimiter = "?"
                            End If
                            i = 2
                        Else
                            oTrans.TextCode = Left(strText, 3)
                            oTrans.Delimiter = Mid(strText, 4, 1)
                            i = 5
                            If oTrans.TextCode = "999" AndAlso Mid(strText, 4, 1) <> "?" Then
                                oTrans.Delimiter = "~"
                            End If
                        End If

                        oTrans.AddData(Mid(strText, i, Len(strText) - i + 1))

                    Case "86E"

                    ' The current transaction is replaced by one that belongs to no statement, so
                    ' lines after the closing balance are appended there and dropped instead of
                    ' landing in the last booking.
                    Case "62F"
                        oTrans = New clAuszug.clTransaction(True)
                End Select
            ElseIf Not String.IsNullOrEmpty(strLine) AndAlso strLine <> "-" Then
                ' Any other non-empty line except "-" continues the current transaction's text.
                ' After :61R: a line longer than 23 characters loses its first two characters and
                ' gets the delimiter and field 99 in front, e.g. "XXabc..." becomes "?99abc..."
                ' with delimiter "?".
                If oTrans IsNot Nothing Then
                    If oTrans.Extended AndAlso strLine.Length > 23 Then
                        strLine = oTrans.Delimiter & "99" & strLine.Substring(2).Trim
                    End If
                    oTrans.AddData(strLine)
                End If
            End If
        Next

        Return oCollection

    End Function


#End Region

    ''' <summary>
    ''' Maps a member name to a two-character code, Nothing for names without one such as
    ''' StatementID. Text1 to Text9 map to 01 to 09, and Text10 to Text16 continue with 0A to 0G.
    ''' </summary>
    Public Shared Function GetFieldAssigment(strField As String) As String
        Select Case strField

            Case "ID"           '42   must also be set if we have a Parent
                Return "42"

            Case "ParentID"     '43   must not be set in summen records
                Return "43"

            Case "StartSaldo"
                Return "38"

            Case "StatementID"
                Return Nothing
            Case "BankCode"
                Return "50"

            Case "AccountNo"
                Return "51"

            Case "EndSaldo"
                Return "40"

            Case "Currency"
                Return "39"

            Case "Value"          '0=undefined
                Return "30"

            Case "Valuta"
                Return "36"

            Case "Date"
                Return "35"

            Case "TextCode"
                Return "37"

            Case "TextCode2"
                Return "34"

            Case "Recipient"
                Return "22"

            Case "Recipient2"
                Return "23"

            Case "RecipientBankCode"
                Return "10"

            Case "RecipientAccountNo"
                Return "11"


            Case "Text1"
                Return "01"

            Case "Text2"
                Return "02"

            Case "Text3"
                Return "03"

            Case "Text4"
                Return "04"

            Case "Text5"
                Return "05"

            Case "Text6"
                Return "06"

            Case "Text7"
                Return "07"

            Case "Text8"
                Return "08"

            Case "Text9"
                Return "09"

            Case "Text10"
                Return "0A"

            Case "Text11"
                Return "0B"

            Case "Text12"
                Return "0C"

            Case "Text13"
                Return "0D"

            Case "Text14"
                Return "0E"

            Case "Text15"
                Return "0F"

            Case "Text16"
                Return "0G"

            Case "EndToEndID"
                Return "41"

            Case "Sammler"
                Return "44"

            Case Else
                Return Nothing
        End Select

    End Function

    ''' <summary>
    ''' Statement header: balances, references, account, currency and the transactions in the order
    ''' they were added. Its public fields become table columns through GetMembers; its properties
    ''' and the Friend ClosingSaldo do not.
    ''' </summary>
    <DebuggerDisplay("{DebugText}")>
    Public Class clAuszug 'Header

        Public StartSaldoString As String
        Public StartSaldo As Decimal
        ''' <summary>
        ''' Friend, so GetFields does not return it and it gets no column; CAMTParse compares it
        ''' with the running balance.
        ''' </summary>
        Friend ClosingSaldo As Decimal

        Public ReferenceID As String      'AcctSvcrRef  (:20:STARTUMS)  CAMT: <ElctrncSeqNb>10</ElctrncSeqNb>
        Public StatementID As String      '(:28C:1810/00001)  CAMT: <Stmt><Id>
        Public StatementDate As Date

        Public BankCode As String
        Public AccountNo As String
        Public Currency As String
        Public FileName As String
        Public PageNumber As Decimal
        Public LastPageIndicator As Boolean
        Public StatementNumber As String
        Public CreationTime As String
        Public CamtMessageType As Integer
        ''' <summary>
        ''' GetTransactions hands out this list itself, so callers see and change the live
        ''' collection.
        ''' </summary>
        Private mTransactions As New List(Of clTransaction)

        Public Sub AddTransaction(oTrans As clTransaction)
            mTransactions.Add(oTrans)
        End Sub

        Public Function GetTransactions() As List(Of clTransaction)
            Return mTransactions
        End Function

        Public Overrides Function ToString() As String
            Return ImportHash
        End Function

        ''' <summary>
        ''' Used by ToString and, together with the transaction's ImportHash, by Parse for the HASH
        ''' column. The start balance is formatted with LocaleGerman; statement date and file name
        ''' are not included, so the same statement read from another file gives the same value.
        ''' </summary>
        Public ReadOnly Property ImportHash As String
            Get
                Return (MakeText(MakeDecimal(StartSaldo, Nothing).ToString(LocaleGerman)) & MakeText(ReferenceID) & MakeText(StatementID) & MakeText("") & MakeText(AccountNo) & MakeText(Currency))
            End Get
        End Property

        ''' <summary>
        ''' Shown in the debugger and traced by CAMTParse: the header line followed by one line per
        ''' transaction through its ToString, which is its ImportHash.
        ''' </summary>
        Public ReadOnly Property DebugText As String
            Get
                Return $"StartSaldo {StartSaldo} ClosingSaldo {ClosingSaldo} Ref {ReferenceID} Stmt {StatementID} Acct {AccountNo} {Currency} Datei {FileName} From={StatementFromDate} To={StatementToDate}" & vbCrLf & String.Join(vbCrLf, mTransactions)
            End Get
        End Property

        ''' <summary>
        ''' Properties rather than fields, so GetMembers adds no column for them; in this code only
        ''' DebugText reads them.
        ''' </summary>
        Public Property StatementFromDate As Date
        Public Property StatementToDate As Date

        ''' <summary>
        ''' One booking line. MT940Style, set by the constructor, decides where most text properties
        ''' come from: MT940 lines split the accumulated :86: text into fields on demand, CAMT lines
        ''' return values stored by ParseNtry. Its public fields and its properties without
        ''' attributes become table columns.
        ''' </summary>
        <DebuggerDisplay("{DebugText}")>
        Public Class clTransaction 'Zeile in Transactions

            Public Value As Decimal  'herausbrröseln bei 61er fortsetzung bei 61el (:60F:, :61:, :86:, :62F:)
            Public TransactionCurrency As String
            Public Valuta As Date
            Public [Date] As Date
            Public TextCode As String
            Private _Delimiter As String

            ''' <summary>
            ''' All text added through AddData, delimiters included; GetText parses it.
            ''' </summary>
            Private Text As String
            Public Pos As Integer
            Public EndSaldo As Decimal
            Public Extended As Boolean 'Also ":61R:"

            Private MT940Style As Boolean = True
            Private mEndToEndID As String

            Private BankTransCode As String

            <mdColumnStyle.NoColumn>
            Public Property Delimiter As String
                Get
                    Return _Delimiter
                End Get
                Set(value As String)
                    _Delimiter = value
                End Set
            End Property

            ''' <summary>
            ''' Null or empty gives an empty string, other values are trimmed, and placeholder texts
            ''' are removed regardless of case and spaces: "Not provided" compares as "NOTPROVIDED"
            ''' and becomes empty.
            ''' </summary>
            Private Function EliminateJunkInfo(value As String) As String
                If String.IsNullOrEmpty(value) Then
                    Return String.Empty
                End If
                value = Trim(value)

                If IsOneOf(value.ToUpper().Replace(" ", ""), "NOTPROVIDED", "KEINEINFORMATIONVORHANDEN", "KEINEINFORMATIONENVORHANDEN") Then
                    Return String.Empty
                End If

                Return value
            End Function

            Public Property EndToEndID As String
                Get
                    Return mEndToEndID
                End Get
                Set(value As String)
                    mEndToEndID = EliminateJunkInfo(value)

                End Set
            End Property

            Public Property BankTransactionCode As String
                Get
                    Return BankTransCode
                End Get
                Set(value As String)
                    BankTransCode = EliminateJunkInfo(value)
                End Set
            End Property

            ''' <summary>
            ''' MT940Parse passes True; CAMTParse and ParseNtry pass False.
            ''' </summary>
            Public Sub New(bMT940 As Boolean)
                MT940Style = bMT940
            End Sub

            Public Property Sammler As Boolean

            Public Overrides Function ToString() As String
                Return ImportHash
            End Function

            Public ReadOnly Property ImportHash As String
                Get
                    Return Value.ToString(LocaleGerman) + Valuta.ToString("dd.MM.yyyy") + [Date].ToString("dd.MM.yyyy") + MakeText(TextCode) + MakeText(Delimiter) + MakeText(Text) + Pos.ToString
                End Get
            End Property

            Public ReadOnly Property DebugText As String
                Get
                    Return String.Format("{0} Valuta {1} Date {2}  {3} {4} {5} Pos: {6}", Value, Valuta.ToShortDateString, [Date].ToShortDateString, TextCode, Delimiter, Text, Pos)
                End Get
            End Property

            Private mnCntData As Integer = 0
            ''' <summary>
            ''' Appends one line to Text and stores it in mText, which the CAMT-style Text
            ''' properties read by index. Input is trimmed, empty lines are ignored, and nothing is
            ''' stored once the counter reaches the last index of mText.
            ''' </summary>
            Public Sub AddData(strLine As String)
                Dim strAdd As String

                strLine = Trim(strLine)

                If mnCntData >= mText.Length - 1 Then Exit Sub
                If String.IsNullOrEmpty(strLine) Then Exit Sub

                ' For TextCode 999 with delimiter "~" the line is cut into chunks of up to 27
                ' characters, each stored with the delimiter and the key 20 plus the counter, e.g.
                ' "~20" for the first chunk when nothing was stored before, so GetText later sees
                ' separate fields; it stops once the counter reaches 10. Example: a 60-character
                ' line gives chunks of 27, 27 and 6 characters.
                If TextCode = "999" AndAlso Delimiter = "~" Then
                    Dim n As Integer = strLine.Length
                    For i As Integer = 0 To n Step 27
                        Dim j As Integer = Min(strLine.Length - i, 27)
                        strAdd = CStr(20 + mnCntData)
                        Text = Text & Delimiter & strAdd & strLine.Substring(i, j)

                        mText(Inc(mnCntData, 1)) = Delimiter & strAdd & strLine.Substring(i, j)
                        If mnCntData >= 10 Then Exit Sub
                    Next
                Else
                    ' Other lines are appended without a separator, so :86: continuation lines
                    ' only form separate fields when they start with their own delimiter.
                    Text = Text & strLine

                    mText(Inc(mnCntData, 1)) = strLine
                End If
            End Sub

            Private moTextExtensions As Dictionary(Of String, String)

            ''' <summary>
            ''' Returns the text of one two-character key from Text split at Delimiter, or Nothing
            ''' if the key is absent. The split is done once and cached, so lines added after the
            ''' first call are not reflected; Parse reads properties only after parsing has
            ''' finished. Pieces of two characters or fewer are dropped and repeated keys are
            ''' concatenated: "?20abc?20def" gives "abcdef" for key 20.
            ''' </summary>
            Public Overloads Function GetText(strType As String) As String
                If moTextExtensions Is Nothing Then
                    moTextExtensions = New Dictionary(Of String, String)

                    Dim arrEntries As String() = Split(Text, Delimiter, -1, CompareMethod.Text)

                    For Each strEntry As String In arrEntries
                        If Not String.IsNullOrEmpty(strEntry) AndAlso strEntry.Length > 2 Then
                            Dim strKey As String = MakeText(Left(strEntry, 2))
                            Dim strValue As String = MakeText(Mid(strEntry, 3, Integer.MaxValue))
                            If moTextExtensions.ContainsKey(strKey) Then

                                moTextExtensions(strKey) += strValue
                            Else
                                moTextExtensions.Add(strKey, strValue)
                            End If
                        End If
                    Next
                End If
                If moTextExtensions.ContainsKey(strType) Then
                    GetText = moTextExtensions(strType)
                Else
                    GetText = Nothing
                End If
            End Function

            Private mType As String = ""


            ''' <summary>
            ''' For MT940 lines the type is field 00 of the :86: text; the setter only affects CAMT
            ''' lines. Parse copies it into an empty Text1.
            ''' </summary>
            Public Property Type As String
                Get
                    If MT940Style Then
                        Return GetText("00")
                    Else
                        Return mType
                    End If
                End Get
                Set(value As String)
                    mType = value
                End Set
            End Property

            Public Property ID As String

            Public Property ParentID As String

            Public Property Reference As String

            Private mRecipient As String = ""
            Private mRecipient2 As String = ""
            ''' <summary>
            ''' For MT940 lines the counterparty name is field 32, for CAMT lines the value stored
            ''' by ParseNtry; the setter always stores the filtered value, which MT940 lines do not
            ''' read.
            ''' </summary>
            Public Property Recipient As String
                Get
                    If MT940Style Then
                        Return GetText("32")
                    Else
                        Return mRecipient
                    End If
                End Get
                Set(value As String)
                    mRecipient = EliminateJunkInfo(value)
                End Set
            End Property

            Public Property Recipient2 As String
                Get
                    If MT940Style Then
                        Return GetText("33")
                    Else
                        Return mRecipient2
                    End If
                End Get
                Set(value As String)
                    mRecipient2 = EliminateJunkInfo(value)
                End Set
            End Property

            ''' <summary>
            ''' NoColumn, like any attribute, keeps these sender properties out of the table;
            ''' ParseNtry still fills them.
            ''' </summary>
            <mdColumnStyle.NoColumn>
            Public Property Sender As String

            <mdColumnStyle.NoColumn>
            Public Property Sender2 As String

            <mdColumnStyle.NoColumn>
            Public Property SenderAccountNo As String '31

            <mdColumnStyle.NoColumn>
            Public Property SenderBankCode As String

            ''' <summary>
            ''' Has 129 entries; the CAMT-style Text1 to Text16 read indices 1 to 16.
            ''' </summary>
            Private mText(128) As String

            ''' <summary>
            ''' For MT940 lines Text1 to Text10 return fields 20 to 29 of the :86: text; the setters
            ''' always write mText, which only CAMT lines read.
            ''' </summary>
            Public Property Text1 As String
                Get
                    If MT940Style Then
                        Return GetText("20")
                    Else
                        Return mText(1)
                    End If
                End Get
                Set(value As String)
                    mText(1) = value
                End Set

            End Property

            Public Property Text2 As String
                Get
                    If MT940Style Then
                        Return GetText("21")
                    Else
                        Return mText(2)
                    End If
                End Get
                Set(value As String)
                    mText(2) = value
                End Set

            End Property

            Public Property Text3 As String
                Get
                    If MT940Style Then
                        Return GetText("22")
                    Else
                        Return mText(3)
                    End If
                End Get
                Set(value As String)
                    mText(3) = value
                End Set

            End Property

            Public Property Text4 As String
                Get
                    If MT940Style Then
                        Return GetText("23")
                    Else
                        Return mText(4)
                    End If
                End Get
                Set(value As String)
                    mText(4) = value
                End Set

            End Property

            Public Property Text5 As String
                Get
                    If MT940Style Then
                        Return GetText("24")
                    Else
                        Return mText(5)
                    End If
                End Get
                Set(value As String)
                    mText(5) = value
                End Set

            End Property

            Public Property Text6 As String
                Get
                    If MT940Style Then
                        Return GetText("25")
                    Else
                        Return mText(6)
                    End If
                End Get
                Set(value As String)
                    mText(6) = value
                End Set

            End Property

            Public Property Text7 As String
                Get
                    If MT940Style Then
                        Return GetText("26")
                    Else
                        Return mText(7)
                    End If
                End Get
                Set(value As String)
                    mText(7) = value
                End Set

            End Property

            Public Property Text8 As String
                Get
                    If MT940Style Then
                        Return GetText("27")
                    Else
                        Return mText(8)
                    End If
                End Get
                Set(value As String)
                    mText(8) = value
                End Set

            End Property

            Public Property Text9 As String
                Get
                    If MT940Style Then
                        Return GetText("28")
                    Else
                        Return mText(9)
                    End If
                End Get
                Set(value As String)
                    mText(9) = value
                End Set

            End Property

            Public Property Text10 As String
                Get
                    If MT940Style Then
                        Return GetText("29")
                    Else
                        Return mText(10)
                    End If
                End Get
                Set(value As String)
                    mText(10) = value
                End Set

            End Property

            ''' <summary>
            ''' For MT940 lines Text11 returns field 99, where the re-prefixed continuation lines
            ''' after :61R: end up.
            ''' </summary>
            Public Property Text11 As String
                Get
                    If MT940Style Then
                        Return GetText("99")
                    Else
                        Return mText(11)
                    End If
                End Get
                Set(value As String)
                    mText(11) = value
                End Set

            End Property

            ''' <summary>
            ''' Text12 to Text16 have no MT940 field and return Nothing for MT940 lines.
            ''' </summary>
            Public Property Text12 As String
                Get
                    If MT940Style Then
                        Return Nothing
                    Else
                        Return mText(12)
                    End If
                End Get
                Set(value As String)
                    mText(12) = value
                End Set

            End Property

            Public Property Text13 As String
                Get
                    If MT940Style Then
                        Return Nothing
                    Else
                        Return mText(13)
                    End If

                End Get
                Set(value As String)
                    mText(13) = value
                End Set

            End Property

            Public Property Text14 As String
                Get
                    If MT940Style Then
                        Return Nothing
                    Else
                        Return mText(14)
                    End If

                End Get
                Set(value As String)
                    mText(14) = value
                End Set

            End Property

            Public Property Text15 As String
                Get
                    If MT940Style Then
                        Return Nothing
                    Else
                        Return mText(15)
                    End If

                End Get
                Set(value As String)
                    mText(15) = value
                End Set

            End Property

            Public Property Text16 As String
                Get
                    If MT940Style Then
                        Return Nothing
                    Else
                        Return mText(16)
                    End If
                End Get
                Set(value As String)
                    mText(16) = value
                End Set

            End Property

            ''' <summary>
            ''' RecipientBankCode, RecipientAccountNo and TextCode2 read fields 30, 31 and 34 for
            ''' MT940 lines; unlike Recipient, their setters store values unfiltered.
            ''' </summary>
            Private mRecipientBankCode As String = ""
            Public Property RecipientBankCode As String
                Get
                    If MT940Style Then
                        Return GetText("30")
                    Else
                        Return mRecipientBankCode
                    End If
                End Get
                Set(value As String)
                    mRecipientBankCode = value
                End Set
            End Property

            Private mRecipientAccountNo As String = ""
            Public Property RecipientAccountNo As String
                Get
                    If MT940Style Then
                        Return GetText("31")
                    Else
                        Return mRecipientAccountNo
                    End If
                End Get
                Set(value As String)
                    mRecipientAccountNo = value
                End Set
            End Property

            Private mTextCode2 As String = ""
            Public Property TextCode2 As String
                Get
                    If MT940Style Then
                        Return GetText("34")
                    Else
                        Return mTextCode2
                    End If
                End Get
                Set(value As String)
                    mTextCode2 = value
                End Set
            End Property

        End Class

    End Class

End Class

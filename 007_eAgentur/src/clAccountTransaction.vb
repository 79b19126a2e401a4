' Holds one imported bank statement line as a row of table 68, with its amounts, dates,
' counterpart bank data and purpose text, and tries to match that line to a contract,
' participation, debit entry or payment transaction. TryAssignWorker runs the matching: explicitly
' set numbers come first, then payment-transaction and debit references, then up to three
' configurable searches, and it fills PossibleContracts and sets ObjektID when one result stands
' out. The ObjektID setter turns a row identifier into the persisted VertragsNr, BeteiligungsNr,
' FondsID and Target fields. CreateTransaction books a split part as a fund transaction and
' updates open items, debit entries and payment plans on the way. Park and UnPark book, or take
' back, a posting on the mandator's park account. GetPurpose is created in SetDefaults and must
' exist before TextContent or AddPurposeLine is used.
Option Explicit On

Imports System.Globalization
Imports System.Text.RegularExpressions
Imports eAgentur.Net.Tools

Public Class clAccountTransaction
	Inherits clRowObjectsBase

	''' <summary>
	''' Column codes for mapping the fields of an import file. Every code here is also a key in
	''' GetKeywords, which pairs it with a display label.
	''' </summary>
	Public Class enFields
		Public Const enUnused = "00"
		Public Const enClientName = "22"
		Public Const enClientNameExt = "23"
		Public Const enAmount = "30"
		Public Const enAmountSoll = "31"
		Public Const enExecutionDate = "35"
		Public Const enValutaDate = "36"
		Public Const enTextCode = "37"
		Public Const enTextCode2 = "34"
		Public Const enStmtStartSaldo = "38"
		Public Const enCurrency = "39"
		Public Const enEndSaldo = "40"
		Public Const enEndToEndID = "41"
		Public Const enID = "42"
		Public Const enParentID = "43"
		Public Const enBulkTrans = "44"

		Public Const enPurpose1 = "01"
		Public Const enPurpose2 = "02"
		Public Const enPurpose3 = "03"
		Public Const enPurpose4 = "04"
		Public Const enPurpose5 = "05"
		Public Const enPurpose6 = "06"
		Public Const enPurpose7 = "07"
		Public Const enPurpose8 = "08"
		Public Const enPurpose9 = "09"
		Public Const enPurpose10 = "0A"
		Public Const enPurpose11 = "0B"
		Public Const enPurpose12 = "0C"
		Public Const enPurpose13 = "0D"
		Public Const enPurpose14 = "0E"
		Public Const enPurpose15 = "0F"
		Public Const enPurpose16 = "0G"

		Public Const enBLZ = "10"
		Public Const enKonto = "11"

		Public Const enProductBLZ = "50"
		Public Const enProductKonto = "51"

	End Class
	''' <summary>
	''' All FieldID attributes of this class begin with this table ID "68".
	''' </summary>
	Public Overrides ReadOnly Property TableID As String
		Get
			Return "68"
		End Get
	End Property

	Public Sub New()

	End Sub

	Public Sub New(DataBlock As clDataBlock)
		MyBase.New(DataBlock)
	End Sub

	''' <summary>
	''' Sets FondsID and Owner to the same product key. Clone uses this overload, passing the
	''' current Owner.
	''' </summary>
	Public Sub New(DataBlock As clDataBlock, strProduct As String)
		MyBase.New(DataBlock)
		Me.FondsID = strProduct
		Me.Owner = strProduct
	End Sub

	Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
		MyBase.New(DataBlock, oRow)
	End Sub

	Public Property IsBulkTrans As Boolean
	''' <summary>
	''' Resetting mType to enNotSet makes the Type getter derive the type again from TextCode on its
	''' next read.
	''' </summary>
	Public Overrides Sub SetDefaults()
		Me.GetPurpose = New List(Of String)
		Me.Done = False
		Me.ErrorMsg = enImportErrors.enNoError
		mType = enTextCodeType.enNotSet
	End Sub

	''' <summary>
	''' Executiondate and Valutadate are untyped, so ToString, Coalesce and MakeDate convert them
	''' where they are read.
	''' </summary>
	<FieldID("68803")>
	Public Property Executiondate
	<FieldID("68804")>
	Public Property Valutadate

	Private mType As enTextCodeType
	Public Enum enTextCodeType
		enNotSet = -1
		enUeberweisung = 1
		enSammelLS = 2
		enOthers = 3
		enAdditionalFunctions = 4
		enOpos = 5
	End Enum

	''' <summary>
	''' Named text code values that TryAssignWorker and TryAssignLS compare against TextCode or
	''' assign to it.
	''' </summary>
	Public Const _0 As Integer = 0
	Public Const _5 As Integer = 5
	Public Const _9 As Integer = 9
	Public Const _20 As Integer = 20
	Public Const _71 As Integer = 71
	Public Const _79 As Integer = 79
	Public Const _92 As Integer = 92
	Public Const _101 As Integer = 101
	Public Const _102 As Integer = 102
	Public Const _108 As Integer = 108
	Public Const _109 As Integer = 109
	Public Const _159 As Integer = 159
	Public Const _171 As Integer = 171
	Public Const _191 As Integer = 191
	Public Const _192 As Integer = 192
	Public Const _193 As Integer = 193
	Public Const _194 As Integer = 194
	Public Const _195 As Integer = 195
	Public Const _196 As Integer = 196
	Public Const _197 As Integer = 197
	Public Const _201 As Integer = 201
	Public Const _202 As Integer = 202

	''' <summary>
	''' The getter derives the type lazily. On the first read with mType still enNotSet, TextCode 92
	''' gives enSammelLS and TextCode 101 gives enUeberweisung. The result is then cached, so a
	''' later change of TextCode, such as TryAssignLS setting it to 101, leaves Type unchanged until
	''' the setter or SetDefaults resets mType.
	''' </summary>
	Public Property Type As enTextCodeType
		Get
			If mType = enTextCodeType.enNotSet Then
				Select Case Me.TextCode
					Case 71, 79, 92, 171, 192
						mType = enTextCodeType.enSammelLS
					Case Else
						mType = enTextCodeType.enUeberweisung
				End Select
			End If
			Return mType
		End Get
		Set(value As enTextCodeType)
			mType = value
		End Set
	End Property

	''' <summary>
	''' Downgrades enSammelLS to enUeberweisung when a SollBuchungsID is present and at least one
	''' candidate is known. Because AndAlso short-circuits, PossibleContracts is only read when
	''' SollBuchungsID is non-empty, and in that case it must already be assigned, as
	''' TryAssignWorker does.
	''' </summary>
	Public ReadOnly Property TypeEstimate As enTextCodeType
		Get
			Dim estimate = Me.Type
			If estimate = enTextCodeType.enSammelLS AndAlso IsNotEmpty(Me.SollBuchungsID) AndAlso Me.PossibleContracts.Length > 0 Then
				estimate = enTextCodeType.enUeberweisung
			End If
			Return estimate
		End Get
	End Property

	<FieldID("68808")>
	Public Property TextCode As Integer
	<FieldID("68815")>
	Public Property TextCode2 As String
	<FieldID("68800")>
	Public Property Hash As String
	<FieldID("68680")>
	Public Property BeteiligungsNr As String
	<FieldID("68620")>
	Public Property VertragsNr As String
	<FieldID("6866W")>
	Public Property TargetID As String
	<FieldID("6876W")>
	Public Property TargetOwner As String

	''' <summary>
	''' The getter picks the first complete key in this order: contract (VertragsNr with FondsID),
	''' then participation, then accounting target, then product (FondsID used as both key and
	''' owner), then mandator (Owner). For example, VertragsNr "7" with FondsID "F1" yields a VT
	''' identifier even when TargetID is also filled.
	''' </summary>
	Public Property ObjektID As clRowIdentifier
		Get
			If IsNotEmpty(VertragsNr) AndAlso IsNotEmpty(FondsID) Then
				Return New clRowIdentifier(VertragsNr, FondsID, xtbl.VT.Table)
			ElseIf IsNotEmpty(BeteiligungsNr) AndAlso IsNotEmpty(FondsID) Then
				Return New clRowIdentifier(BeteiligungsNr, FondsID, xtbl.BN.Table)
			ElseIf IsNotEmpty(TargetID) AndAlso IsNotEmpty(TargetOwner) Then
				' For an accounting target, the identifier of the object behind the target is
				' returned, not the target row itself.
				Return New clAccountingTarget(DataBlock, New clRowIdentifier(TargetID, TargetOwner, xtbl.BZ.Table)).TargetIdentifier
			ElseIf IsNotEmpty(FondsID) Then
				Return New clRowIdentifier(FondsID, FondsID, xtbl.PR.Table)
			ElseIf IsNotEmpty(Owner) Then
				Return New clRowIdentifier(Owner, xtbl.MN.Table)
			Else
				Return Nothing
			End If
		End Get
		Set(value As clRowIdentifier)
			' Nothing clears every key field except Owner, so the getter then falls through to the
			' mandator identifier.
			If value Is Nothing Then
				Me.VertragsNr = Nothing
				Me.BeteiligungsNr = Nothing
				Me.FondsID = Nothing
				Me.TargetID = Nothing
				Me.TargetOwner = Nothing
			ElseIf value.TableID = "6W" Then
				Me.TargetID = value.Key
				Me.TargetOwner = value.Owner
				Me.FondsID = Nothing
				Me.VertragsNr = Nothing
				Me.BeteiligungsNr = Nothing
			ElseIf value.Table.OwnerType = enOwnerType.EnOwnerMandant AndAlso value.TableID.IsAnyOf(TableMap.PersonTables) Then
				Dim oTarget = clAccountingTarget.GetAccountingTarget(DataBlock, value, Owner)

				Me.VertragsNr = Nothing
				Me.BeteiligungsNr = Nothing
				Me.TargetID = oTarget.Key
				Me.TargetOwner = oTarget.Owner
			Else
				' Table "20" stores the contract key and also copies field 20610 of that row into
				' BeteiligungsNr. Table "80" stores only the participation, and "21" clears both.
				' Any other table ID leaves both fields unchanged.
				Select Case value.TableID
					Case "20"
						Me.VertragsNr = value.Key
						Me.BeteiligungsNr = Me.DataBlock.GetRow(value, False, False).FieldData("20610", Nothing).ValueString
					Case "80"
						Me.VertragsNr = Nothing
						Me.BeteiligungsNr = value.Key
					Case "21"
						Me.VertragsNr = Nothing
						Me.BeteiligungsNr = Nothing
				End Select
				Me.TargetID = Nothing
				Me.TargetOwner = Nothing

				' FondsID is taken over only from product-owned tables. For the other tables it
				' keeps its previous value.
				If value.Table.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt Then
					Me.FondsID = value.Owner
				End If

				' When this check throws, the number and target fields above have already been
				' changed.
				If value.Table.OwnerType <> mdFieldmap.enOwnerType.enOwnerProdukt AndAlso Not value.TableID.IsAnyOf({"24", "2A", "23"}) Then
					Throw New ArgumentException("wrong rowidentifier for assigning the objekt id")
				End If
			End If

		End Set
	End Property

	''' <summary>
	''' Candidate objects found by the last TryAssignWorker run. TryAssignWorker leaves it unchanged
	''' when it returns early after a ZV or LS match.
	''' </summary>
	Public Property PossibleContracts As clRowIdentifier()

	Private mSollTransactionSet As clSollTransactionSet
	Public Property SollTransactionSet As clSollTransactionSet
		Get
			Return mSollTransactionSet
		End Get
		Set(value As clSollTransactionSet)
			' Setting the set also moves FondsID to the set's owner and stores its TransactionID.
			' Assigning Nothing restores FondsID to Owner and sets ZahlungsverkehrID to 0.
			mSollTransactionSet = value
			Me.FondsID = If(value Is Nothing, Owner, value.Owner)
			Me.ZahlungsverkehrID = If(value Is Nothing, 0, value.TransactionID)
		End Set
	End Property
	<FieldID("68806")>
	Public Property Done As Boolean
	<FieldID("68805")>
	Public Property ErrorMsg As enImportErrors

	<FieldID("68661")>
	Public Property GegenKonto As Integer
	<FieldID("68665")>
	Public Property SollBuchungsID As String

	<FieldID("6866J")>
	Public Property ZahlungsverkehrID As Integer?
	<FieldID("68801")>
	Public Property Bemerkung As String
	<FieldID("68813")>
	Public Property Transaktion As Integer
	<FieldID("68816")>
	Public Property EndToEndID As String
	<FieldID("68668")>
	Public Property ParentID As String

	''' <summary>
	''' Amount and Saldo round every assigned value to 2 decimal places through RoundKfmDec, so a
	''' read returns the rounded value.
	''' </summary>
	Private m_nAmount As Decimal
	<FieldID("68802")>
	Public Property Amount As Decimal
		Get
			Return m_nAmount
		End Get
		Set(value As Decimal)
			m_nAmount = RoundKfmDec(value, 2)
		End Set
	End Property
	<FieldID("68720")>
	Public Property FondsID As String

	<FieldID("68664")>
	Public Property Currency As String

	<FieldID("68814")>
	Public Property EndSaldo As Decimal

    Private m_Saldo As Decimal
    <FieldID("68807")>
	Public Property Saldo As Decimal
        Get
            Return m_Saldo
        End Get
        Set(value As Decimal)
            m_Saldo = RoundKfmDec(value, 2)
        End Set
    End Property

	''' <summary>
	''' The account and bank code setters remove all spaces. For example, "DE12 3456" is stored as
	''' "DE123456", and TryAssign2 then tests the first two characters for letters to recognise an
	''' IBAN.
	''' </summary>
	Private m_AccountNumber As String
	<FieldID("68812")>
	Public Property AccountNumber As String
        Get
            Return m_AccountNumber
        End Get
        Set(value As String)
            m_AccountNumber = Replace(value, " ", "", StringComparison.InvariantCulture)
        End Set
    End Property

	Private m_strBankCode As String
	<FieldID("68811")>
	Public Property BankCode As String
        Get
            Return m_strBankCode
        End Get
        Set(value As String)
            m_strBankCode = Replace(value, " ", "", StringComparison.InvariantCulture)
        End Set
    End Property

	Private m_ProductAccountNumber As String
	Public Property ProductAccountNumber As String
        Get
            Return m_ProductAccountNumber
        End Get
        Set(value As String)
            m_ProductAccountNumber = Replace(value, " ", "", StringComparison.InvariantCulture)
        End Set
    End Property

	Private m_strProductBankCode As String
	Public Property ProductBankCode As String
        Get
            Return m_strProductBankCode
        End Get
        Set(value As String)
            m_strProductBankCode = Replace(value, " ", "", StringComparison.InvariantCulture)
        End Set
    End Property

	''' <summary>
	''' Purpose lines of the booking text. The list is created by SetDefaults and filled through
	''' AddPurposeLine or the TextContent setter.
	''' </summary>
	Public GetPurpose As List(Of String)

	''' <summary>
	''' The getter joins ClientName, ClientNameExtension and each non-empty purpose line with "|".
	''' For example, name "ABC", an empty extension and the lines "X" and "" give "ABC||X".
	''' </summary>
	<FieldID("68810")>
	Public Property TextContent As String
		Get
			Dim strRC As String = ClientName & "|" & ClientNameExtension
			For i As Integer = 0 To GetPurpose.Count - 1
				If GetPurpose(i) <> "" Then
					strRC &= "|" & GetPurpose(i)
				End If
			Next
			Return strRC

		End Get
        Set(value As String)
            ' A trailing "|" is appended before splitting. "ABC|D|X|Y" therefore becomes the
            ' elements ABC, D, X, Y and "", and the empty last element is dropped by
            ' AddPurposeLine.
            Dim starr() As String = Split(MakeText(value) & "|", "|", -1, CompareMethod.Text)
            ClientName = starr(0)
            If starr.GetUpperBound(0) > 0 Then
                ClientNameExtension = starr(1)
            Else
                ClientNameExtension = ""
            End If
            ' The setter replaces the purpose lines instead of adding to them, so parts from index
            ' 2 onward become the complete new list.
            GetPurpose.Clear()
            For i As Integer = 2 To starr.GetUpperBound(0)
                AddPurposeLine(starr(i))
            Next i
        End Set
    End Property

    Private m_ClientName As String
	Public Property ClientName As String
        Get
            Return m_ClientName
        End Get
        Set(value As String)
            ' Names are capped at 27 characters. For a 30-character value, characters 28 to 30 are
            ' trimmed and appended to the existing extension, which is itself cut to 27
            ' characters.
            If Len(value) > 27 Then
                Dim strRest = Trim(Mid(value, 28, Integer.MaxValue))

                m_ClientNameExtension = Left(m_ClientNameExtension & strRest, 27)
            End If

            m_ClientName = Left(value, 27)
        End Set
    End Property

    Private m_ClientNameExtension As String
	Public Property ClientNameExtension As String
        Get
            Return m_ClientNameExtension
        End Get
        Set(value As String)
            m_ClientNameExtension = value
        End Set
    End Property

    Public ProcessID As String
	Public ProcessAttribute As String


	''' <summary>
	''' A debug flag, off by default here, selects the older line-splitting variant. Otherwise each
	''' non-empty text is stored unchanged as one line.
	''' </summary>
	Public Sub AddPurposeLine(strPurpose As String)
		If mdTools.IsDebugFlagTrue("#131646_AccountImportUseOldAddPurposeLineFunction", False) Then
			AddPurposeLineOld(strPurpose)
		Else
			AddPurposeLineNew(strPurpose)
		End If
	End Sub

	''' <summary>
	''' Splits the text on commas and repacks the pieces into lines. A text without commas is cut
	''' into chunks of 27 characters.
	''' </summary>
	Private Sub AddPurposeLineOld(strPurpose As String)
		If String.IsNullOrEmpty(strPurpose) Then Return

		Dim strParts As String() = mdToolsPrivate.Split(strPurpose, ",", -1, CompareMethod.Text)
		Dim strLine = ""

		' With this second flag, a piece starting with a digit is rejoined to the piece before it.
		' "Rate 1,50,Fee" becomes "Rate 1,50" and "Fee", which keeps decimal numbers in one piece.
		If mdTools.IsDebugFlagTrue("#131646_AccountImportFixCommaAfterFirstSplit", False) Then
			Dim lst = New List(Of String)()
			strLine = strParts(0).Trim()
			For i = 1 To strParts.Length - 1
				strPurpose = strParts(i).Trim()
				If Not String.IsNullOrEmpty(strPurpose) Then
					If strPurpose.ToCharArray()(0) >= "0"c AndAlso strPurpose.ToCharArray()(0) <= "9"c Then
						strLine &= "," + strPurpose
					Else
						lst.Add(strLine)
						strLine = strPurpose
					End If
				End If
			Next
			If mdTools.IsNotEmpty(strLine) Then
				lst.Add(strLine)
			End If
			strParts = lst.ToArray()
			' If only one piece is left, strParts has length 1 and the chunking branch below works
			' on this rejoined text instead of the raw input.
			If lst.Count > 0 Then
				strPurpose = lst(0)
			End If
			strLine = String.Empty
		End If

		' Pieces are joined while the line stays within 25 characters, not counting the separator.
		' The separator is "," before a piece starting with a digit and ", " otherwise. When the
		' next piece would pass the limit, the current line is stored and a new line starts with
		' that piece.
		If strParts.Length > 1 Then
			For i As Integer = 0 To strParts.Length - 1
				strPurpose = strParts(i).Trim
				If String.IsNullOrEmpty(strPurpose) Then Continue For

				If (strLine.Length + strPurpose.Length) <= 25 Then
					If strLine <> "" Then
						strLine &= mdToolsPrivate.IIf(Of String)(strPurpose.ToCharArray()(0) >= "0"c AndAlso strPurpose.ToCharArray()(0) <= "9"c, ",", ", ")
					End If
					strLine &= strPurpose
				Else
					If strLine <> "" Then
						GetPurpose.Add(strLine)
					End If
					strLine = strPurpose
				End If
			Next

			If strLine <> "" Then
				GetPurpose.Add(strLine)
			End If
		Else
			' A 60-character text without commas becomes lines of 27, 27 and 6 characters.
			For i As Integer = 0 To strPurpose.Length - 1 Step 27
				GetPurpose.Add(strPurpose.Substring(i, Math.Min(27, strPurpose.Length - i)))
			Next
		End If
	End Sub

	Private Sub AddPurposeLineNew(strPurpose As String)
		If mdTools.IsNotEmpty(strPurpose) Then
			GetPurpose.Add(strPurpose)
		End If
	End Sub

	''' <summary>
	''' The copy gets the same DataBlock and Owner and a copy of this row's field values. Its status
	''' enPreparedForAdding marks the copy as a row that is not yet stored.
	''' </summary>
	Public Function Clone() As clAccountTransaction
		Dim RC As New clAccountTransaction(Me.DataBlock, Me.Owner)

		Rc.FillObject(Me.Row)
		RC.Row.Status = clRowData.enRowStatus.enPreparedForAdding

		Return RC

	End Function
	Public Overrides Function ToString() As String
		' Dates that cannot be converted print as empty. Amounts use the invariant culture, so the
		' decimal separator is always ".".
		Dim strRC As String = "Date: " & If(MakedateNullable(Executiondate, Nothing) Is Nothing, "", MakeDate(Executiondate, Nothing).ToString("dd.MM.yyyy")) & vbCrLf
		strRC &= "Valuta: " & If(MakedateNullable(Valutadate, Nothing) Is Nothing, "", MakeDate(Valutadate, Nothing).ToString("dd.MM.yyyy")) & vbCrLf
		strRC &= "Amount: " & (m_nAmount).ToString(CultureInfo.InvariantCulture) & vbCrLf
		strRC &= "Saldo: " & (Saldo).ToString(CultureInfo.InvariantCulture) & vbCrLf
		strRC &= "BLZ: " & m_strBankCode & vbCrLf
		strRC &= "Kto: " & m_AccountNumber & vbCrLf
        strRC &= "Name: " & ClientName & vbCrLf
        strRC &= "Name Ext.: " & ClientNameExtension & vbCrLf
        strRC &= "Fonds: " & FondsID & vbCrLf
		For i As Integer = 0 To GetPurpose.Count - 1
			strRC &= "Purpose " & CStr(i) & ": " & GetPurpose(i) & vbCrLf
		Next
		Return strRC

	End Function
	''' <summary>
	''' Returns true when another import row has the same Hash under a different Transaktion value.
	''' Rows with the same Transaktion do not count as duplicates.
	''' </summary>
	Public Function CheckHashExist() As Boolean
		Dim oQuery As New clSQLQueryNew(enSqlFlags.None)
		oQuery.Fields.Add(xtbl.IB.ID)
		oQuery.Where.AddSimplePart(DataBlock.FieldMap.Item(xtbl.IB.Hash), Hash)
		oQuery.Where.AddSimplePart(New clRowData.clFieldData(DataBlock.FieldMap.Item(xtbl.IB.Transaction), Transaktion), enClause_Operator.Clause_NotEqual)

		Dim oTable As DataTable = DataBlock.GetDataEngine.GetDataTableFromQuery(oQuery.GetSQL)

		Return (oTable.Rows.Count > 0)
	End Function

	''' <summary>
	''' Any call throws NotSupportedException.
	''' </summary>
	<Obsolete("Dont use this function, it throws an exception now")>
	Public Sub CalcHash()
		Throw New NotSupportedException()
	End Sub

	Public Enum enImportErrors
		enNoError = 0
		enDuplicateHash = 1
		enUserDeleted = 2
		enChangedOwner = 3
		enSplit = 4
		enParked = 5
	End Enum

	''' <summary>
	''' Only enDuplicateHash has a text. Every other value returns "".
	''' </summary>
	Public Function GetErrorDescription(lError As enImportErrors)
		Select Case lError
			Case enImportErrors.enDuplicateHash
				Return "Buchung schon vorhanden"
			Case Else
				Return ""
		End Select
	End Function

	''' <summary>
	''' Looks up contracts whose MgNr equals the number with spaces removed, within the allowed
	''' products. A contract is accepted when the phonetic form of its customer's surname occurs
	''' inside the phonetic form of the booking text; the surname is tried both raw and after
	''' clDTAUS.FormatText. The first accepted row wins.
	''' </summary>
	Private Shared Function VerifyMatch(oDataBlock As clDataBlock, strNumber As String, strAllowedFonds As String(), strPhonetic As String) As clRowIdentifier

		Dim oQuery As New clSQLQueryNew(enSqlFlags.None)

		oQuery.Fields.Add(xtbl.VT.MgNr)
		oQuery.Fields.Add(xtbl.VT.VertragsNr)
		oQuery.Fields.Add(xtbl.VT.Owner)

		oQuery.Where.AddSimplePart(oDataBlock.FieldMap.Item(xtbl.VT.MgNr), clStrUtil.StripSpaces(strNumber))
		oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionIn(oDataBlock.FieldMap.Item(xtbl.VT.Owner), strAllowedFonds))

		Dim oTable As DataTable = oDataBlock.GetDataEngine.GetDataTableFromQuery(oQuery.GetSQL)

		For Each oRow As DataRow In oTable.Rows
			Dim oCustomer As New clCustomer(oDataBlock, mdTypes.MakeText(oRow(0)))
			Dim strNachname As String = mdTypes.MakeText(oCustomer.Address.Nachname)

			If strPhonetic Like "*" & mdPhonetic.Phonetic(strNachname) & "*" Then
				Return New clRowIdentifier(mdTypes.MakeText(oRow(1)), mdTypes.MakeText(oRow(2)), xtbl.VT.Table)
			ElseIf strPhonetic Like "*" & mdPhonetic.Phonetic(clDTAUS.FormatText(strNachname)) & "*" Then
				Return New clRowIdentifier(mdTypes.MakeText(oRow(1)), mdTypes.MakeText(oRow(2)), xtbl.VT.Table)
			End If
		Next

        Return Nothing
    End Function

	''' <summary>
	''' Finds a payment transaction row by TransactionID within the allowed products, ignoring rows
	''' that already have a booking date or a deletion date. Only the first row is returned. A
	''' Nothing table makes the comparison false, so the result is Nothing.
	''' </summary>
	Private Shared Function VerifyMatchZV(DataBlock As clDataBlock, strID As String, strAllowedFonds As String(), dDate As DateTime, dValue As Decimal) As clSollTransactionSet

		Dim oQuery As New clSQLQueryNew(enSqlFlags.None)

		oQuery.From.Table = xtbl.ZV.Table

		oQuery.Where.AddSimplePart(xtbl.ZV.DateBooking, Nothing, enClause_Operator.Clause_IS)
		oQuery.Where.AddSimplePart(xtbl.ZV.DeletionDate, Nothing, enClause_Operator.Clause_IS)
		oQuery.Where.AddSimplePart(xtbl.ZV.TransactionID, strID)
		oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionIn(DataBlock.FieldMap.Item(xtbl.ZV.Owner), strAllowedFonds))

		Dim oTable As DataTable = DataBlock.GetDataEngine.GetDataTableFromQuery(oQuery.GetSQL)

		If oTable?.Rows.Count > 0 Then
			Return New clSollTransactionSet(DataBlock, New clRowData(oTable.Rows(0)))
		Else
			Return Nothing
		End If

	End Function
	''' <summary>
	''' A leading "65" is removed from the ID before the lookup by SB ID. The value of a matching
	''' debit entry's target is returned as a row identifier.
	''' </summary>
	Private Shared Function VerifyMatchRLS(DataBlock As clDataBlock, strID As String, strAllowedFonds As String(), dDate As DateTime, dValue As Decimal) As clRowIdentifier

		If IsNotEmpty(strID) AndAlso strID.StartsWith("65") Then
			strID = strID.Substring(2)
		End If
		Dim oQuery As New clSQLQueryNew(enSqlFlags.None)

		oQuery.Fields.Add(xtbl.SB.DueDate)
		oQuery.Fields.Add(xtbl.SB.State)
		oQuery.Fields.Add(xtbl.SB.Value)
		oQuery.Fields.Add(xtbl.SB.VertragsNr)
		oQuery.Fields.Add(xtbl.SB.BetNr)
		oQuery.Fields.Add(xtbl.SB.Owner)

		oQuery.Where.AddSimplePart(DataBlock.FieldMap.Item(xtbl.SB.ID), strID)
		oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionIn(DataBlock.FieldMap.Item(xtbl.SB.Owner), strAllowedFonds))

		Dim oTable As DataTable = DataBlock.GetDataEngine.GetDataTableFromQuery(oQuery.GetSQL)

		For Each oRow As DataRow In oTable.Rows
			Dim dPaymentDate As DateTime = mdTypes.MakeDate(oRow(0))
			Dim iInterval As Integer = mdTypes.MakeInt(oRow(1))
			Dim dPaymentAmount As Decimal = Math.Abs(mdTypes.MakeDecimal(oRow(2)))
			dValue = Math.Abs(dValue)

			' A debit entry matches when three tests pass. Its due date must lie between 15 days
			' after and 400 days before the booking date, with the range checked by Between. Its
			' state must be 2 or 7. The absolute amounts must differ by at most 25. For example, a
			' planned 100 accepts a received 120 but not 130, and a booking 10 days before the due
			' date passes while one 20 days before fails.
			If Between((dDate - dPaymentDate).TotalDays, -15, 400) AndAlso IsOneOf(iInterval, 2, 7) AndAlso Between(dValue, dPaymentAmount - 25, dPaymentAmount + 25) Then
				' The contract is preferred, then the participation. If both are empty, the owning
				' product is returned with its key used as both key and owner.
				If IsNotEmpty(mdTypes.MakeText(oRow(3))) Then
					Return New clRowIdentifier(mdTypes.MakeText(oRow(3)), mdTypes.MakeText(oRow(5)), xtbl.VT.Table)
				ElseIf IsNotEmpty(mdTypes.MakeText(oRow(4))) Then
					Return New clRowIdentifier(mdTypes.MakeText(oRow(4)), mdTypes.MakeText(oRow(5)), xtbl.BN.Table)
				Else
					Return New clRowIdentifier(mdTypes.MakeText(oRow(5)), mdTypes.MakeText(oRow(5)), xtbl.PR.Table)
				End If
			End If
		Next

		Return Nothing

	End Function

	''' <summary>
	''' Runs the assignment searches in a fixed order. Success of the ZV or LS search returns at
	''' once, after that method has already saved.
	''' </summary>
	Public Sub TryAssignWorker(AllowedFonds() As String)

		Dim AssignList As New List(Of clRowIdentifier)

		If IsNotEmpty(Me.VertragsNr) OrElse IsNotEmpty(Me.BeteiligungsNr) Then 'The import has already a contract or participation number defined. If the contract or partipantion exists use it else proccess import automatically
			Me.ValidateAssign(AssignList, AllowedFonds)
		End If

		' The searches run only when explicit validation found nothing, for example when
		' VertragsNr names a contract that does not exist.
		If AssignList.Count = 0 Then
			' Versuche das Zahlungsverkehr-Suchen
			If IsOneOf(TextCode, {_191, _192, _193, _194, _195, _196, _197}) Then
				If Me.TryAssignZV(AllowedFonds) Then
					Return
				End If
			End If

			If Me.TryAssignLS(AssignList, AllowedFonds) Then Return
			' The configured mode adds searches step by step. Value 1 runs the regex search, value
			' 2 adds the counterpart account search and value 3 adds the search by earlier booking
			' texts.
			If mdGlobals.Settings.DBProps.ImportAssignFindContractMode.Value >= 1 Then
				TryAssign(AssignList, AllowedFonds)
			End If
			If mdGlobals.Settings.DBProps.ImportAssignFindContractMode.Value >= 2 Then
				TryAssign2(AssignList, AllowedFonds)
			End If
			If mdGlobals.Settings.DBProps.ImportAssignFindContractMode.Value >= 3 Then
				TryAssign3(AssignList, AllowedFonds)
			End If
			' Keeps only contract and participation candidates, drops repeated FullIDs and keeps
			' the first occurrence in its place.
			Dim lListEx As New List(Of clRowIdentifier)
			Dim lFullIDs As New List(Of String)
			For Each oListEntry In AssignList
				Select Case oListEntry.TableID
					Case xtbl.VT.TableID, xtbl.BN.TableID
						If Not lFullIDs.Contains(oListEntry.FullID) Then
							lListEx.Add(oListEntry)
							lFullIDs.Add(oListEntry.FullID)
						End If
				End Select
			Next
			Me.PossibleContracts = lListEx.ToArray

			' A single candidate is assigned. With exactly a contract followed by a participation,
			' as regex and account searches can produce, the contract is taken. Any other mix is
			' only offered through PossibleContracts.
			If lListEx.Count = 1 Then
				Me.ObjektID = lListEx(0)
			ElseIf lListEx.Count = 2 AndAlso lListEx(0).TableID = xtbl.VT.TableID AndAlso lListEx(1).TableID = xtbl.BN.TableID Then
				Me.ObjektID = lListEx(0)
			End If

		Else
			' Candidates from explicit validation are stored unfiltered, and ObjektID is not
			' touched.
			Me.PossibleContracts = AssignList.ToArray
		End If

	End Sub

	''' <summary>
	''' VertragsNr takes precedence over BeteiligungsNr. QueryRow returns a row with status
	''' enPreparedForAdding when nothing is stored under that key, and such a row is not added.
	''' </summary>
	Public Sub ValidateAssign(ByRef PossibleContracts As List(Of clRowIdentifier), strAllowedFonds As String())
		If IsNotEmpty(Me.VertragsNr) Then
			Dim oRow = DataBlock.QueryRow(New clRowIdentifier(Me.VertragsNr, Me.FondsID, xtbl.VT.Table), False)
			If oRow.Status <> clRowData.enRowStatus.enPreparedForAdding Then
				PossibleContracts.Add(oRow.Identifier)
			End If
		ElseIf IsNotEmpty(Me.BeteiligungsNr) Then
			Dim oRow = DataBlock.QueryRow(New clRowIdentifier(Me.BeteiligungsNr, Me.FondsID, xtbl.BN.Table), False)
			If oRow.Status <> clRowData.enRowStatus.enPreparedForAdding Then
				PossibleContracts.Add(oRow.Identifier)
			End If
		End If
	End Sub
	''' <summary>
	''' Reads the regex configured for the mandator whose ID equals FondsID. With no pattern,
	''' nothing is added.
	''' </summary>
	Public Sub TryAssign(ByRef PossibleContracts As List(Of clRowIdentifier), strAllowedFonds As String())

		Dim Values As New Collection()

		Values.Add(New Object() {xtbl.MN.ID, Me.FondsID})

		Dim strPattern As String = MakeText(DataBlock.GetDom(xtbl.MN.RegExp, enDOMFunction.DOMFirst, Values))

		If Not String.IsNullOrEmpty(strPattern) Then
			Dim oRegex As New Regex(strPattern)
			Dim strContent As String = Me.TextContent
			' The phonetic form of the whole text is computed once and reused for every candidate
			' number.
			Dim strPhonetic = mdPhonetic.Phonetic(strContent)

            For Each oMatch As Match In oRegex.Matches(strContent)
                Dim oOwner As clRowIdentifier = VerifyMatch(DataBlock, MakeText(oMatch.Value).Replace(" ", ""), strAllowedFonds, strPhonetic)

                If oOwner IsNot Nothing Then
                    PossibleContracts.Add(oOwner)
                End If

                For Each strText As Capture In oMatch.Captures
                    oOwner = VerifyMatch(DataBlock, MakeText(strText.Value).Replace(" ", ""), strAllowedFonds, strPhonetic)

                    If oOwner IsNot Nothing Then
                        PossibleContracts.Add(oOwner)
                    End If
                Next

                ' Groups include group 0, the whole match, so one number can be added more than
                ' once. The FullID de-duplication in TryAssignWorker removes those repeats.
                For Each strText As Capture In oMatch.Groups
                    oOwner = VerifyMatch(DataBlock, MakeText(strText.Value).Replace(" ", ""), strAllowedFonds, strPhonetic)

                    If oOwner IsNot Nothing Then
                        PossibleContracts.Add(oOwner)
                    End If
                Next ' strText

            Next
        End If

		Exit Sub

	End Sub

	''' <summary>
	''' The stored SollBuchungsID is tried first, then the EndToEndID. On a hit, the candidate is
	''' added, the ID and ObjektID are stored, TextCode is set to 101 and the row is saved.
	''' </summary>
	Public Function TryAssignLS(ByRef PossibleObjects As List(Of clRowIdentifier), strAllowedFonds As String()) As Boolean

		If IsNotEmpty(Me.SollBuchungsID) OrElse IsNotEmpty(Me.EndToEndID) Then

			Dim strID As String = Coalesce(Me.SollBuchungsID, Me.EndToEndID)
			Dim oPayment As clRowIdentifier = VerifyMatchRLS(DataBlock, strID, strAllowedFonds, MakeDate(Coalesce(Me.Valutadate, Me.Executiondate)), Me.Amount)

			If oPayment IsNot Nothing Then
				PossibleObjects.Add(oPayment)
				SollBuchungsID = strID
				Me.ObjektID = oPayment
				TextCode = _101
				Save()
				Return True
			End If
		End If

		' A Static local in an instance method exists once per object, so each object builds this
		' regex only once. A match is one of the characters #, *, @ or = followed by eight
		' uppercase hex digits, and it is passed on including that first character.
		Static m_rAcc As New Regex("[\#*@\=][0-9A-F][0-9A-F][0-9A-F][0-9A-F][0-9A-F][0-9A-F][0-9A-F][0-9A-F]")

		For Each oMatch As Match In m_rAcc.Matches(Me.TextContent)
			Dim strID As String = MakeText(oMatch.Value)
			Dim oPayment As clRowIdentifier = VerifyMatchRLS(DataBlock, strID, strAllowedFonds, MakeDate(Coalesce(Me.Valutadate, Me.Executiondate)), Me.Amount)

			If oPayment IsNot Nothing Then
				PossibleObjects.Add(oPayment)
				SollBuchungsID = strID
				Me.ObjektID = oPayment
				TextCode = _101
				Save()
				Return True
			End If
		Next

		Return False

	End Function

	''' <summary>
	''' Assigning SollTransactionSet changes FondsID and ZahlungsverkehrID even when the lookup
	''' fails: a failed lookup sets FondsID back to Owner and the ID to 0.
	''' </summary>
	Public Function TryAssignZV(arrAllowedFonds As String()) As Boolean

		If IsNotEmpty(Me.EndToEndID) Then
			Me.SollTransactionSet = VerifyMatchZV(DataBlock, EndToEndID, arrAllowedFonds, MakeDate(Coalesce(Me.Valutadate, Me.Executiondate)), Me.Amount)
			If Me.SollTransactionSet IsNot Nothing Then
				Save()
				Return True
			End If
		End If

		' Matches "6J", a number and a "+" suffix. For "6J123+AB", the number is 123 and AB
		' narrows the products.
		Static m_rAcc As New Regex("6J[0-9]+ ?[+] ?[a-zA-Z0-9]+")

		For Each oMatch As Match In m_rAcc.Matches(Me.TextContent)
			Dim lst As String()
			lst = MakeText(oMatch.Value).Substring(2).Split("+"c, StringSplitOptions.None)

			If lst.Length > 1 AndAlso IsNotEmpty(lst(1)) Then
				' The narrowed list replaces the parameter, so every later match in this loop
				' searches only within those products.
				arrAllowedFonds = arrAllowedFonds.Where(Function(f As String) f.StartsWith(lst(1))).ToArray()
			End If

			Me.SollTransactionSet = VerifyMatchZV(DataBlock, lst(0), arrAllowedFonds, MakeDate(Coalesce(Me.Valutadate, Me.Executiondate)), Me.Amount)
			If Me.SollTransactionSet IsNot Nothing Then
				Save()
				Return True
			End If
		Next

		Return False

	End Function
	''' <summary>
	''' Searches contracts or participations by the counterpart account. Without an AccountNumber,
	''' nothing is added.
	''' </summary>
	Public Sub TryAssign2(ByRef PossibleContracts As List(Of clRowIdentifier), strAllowedFonds As String())
		If Not String.IsNullOrEmpty(AccountNumber) Then

			Dim strSQL As String = ""
			Dim parms As New List(Of System.Data.Common.DbParameter)
			' In the new bank account mode, the SQL returns only participation keys plus two NULL
			' columns, so only participation candidates can come from it. It matches by IBAN, or
			' by account number together with bank code.
			If mdGlobals.Settings.DBProps.UseNewBankAccountUsage.Value Then
				Dim xtxt As New xElement("sql")

				xtxt.Add("SELECT BN_BetNr, BN_Owner, NULL, NULL
							FROM Agentur_KV_Kontoverbindungen
							INNER JOIN Agentur_ZK_ZweckKonten ON ZK_KontoVerbindung = KV_ID AND ZK_Owner = KV_Owner
							INNER JOIN Fonds_BN_Beteiligungen ON BN_BetNr = ZK_MgNr AND BN_Owner = ZK_Produkt
							WHERE KV_IBAN = @KontoNr OR (KV_KontoNr = @KontoNr AND KV_BLZ = @BLZ)")
				' XElement.Add with a string appends text content, and Value returns that text.
				' This turns the multi-line literal into plain SQL.
				strSQL = xtxt.Value
				parms.Add(DBLayer.NewParameter("KontoNr", AccountNumber))
				parms.Add(DBLayer.NewParameter("BLZ", MakeText(Me.BankCode)))
			Else
				Dim oQuery As clSQLQueryNew = New clSQLQueryNew(enSqlFlags.None)

				oQuery.From.Table = xtbl.VT.Table

				oQuery.From.AddTable(xtbl.KV.Table, JOIN_TYPE.INNER_JOIN)

				oQuery.Fields.Add(xtbl.KV.MgNr)
				oQuery.Fields.Add(xtbl.KV.Owner)

				oQuery.Fields.Add(xtbl.VT.VertragsNr)
				oQuery.Fields.Add(xtbl.VT.Owner)

				' Two leading letters mark an IBAN. Otherwise the bank code and the account number
				' must both match.
				If Char.IsLetter(AccountNumber, 0) AndAlso Char.IsLetter(AccountNumber, 1) Then
					oQuery.Where.AddSimplePart(xtbl.KV.IBAN, AccountNumber)
				Else
					'blz
					oQuery.Where.AddSimplePart(xtbl.KV.BLZ, Me.BankCode)
					'account number
					oQuery.Where.AddSimplePart(xtbl.KV.KontoNr, AccountNumber)
				End If
                oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionIn(DataBlock.FieldMap.Item(xtbl.KV.Owner), strAllowedFonds))
                strSQL = oQuery.GetSQL
			End If

			Dim oTable As DataTable = DataBlock.GetDataEngine.GetDataTableFromQuery(strSQL, Params:=parms.ToArray)

            For Each oRow As DataRow In oTable.Rows
                Dim oBeteiligung As New clRowIdentifier(mdTypes.MakeText(oRow(0)), mdTypes.MakeText(oRow(1)), xtbl.BN.Table)
                Dim oVertrag As New clRowIdentifier(mdTypes.MakeText(oRow(2)), mdTypes.MakeText(oRow(3)), xtbl.VT.Table)

                ' A contract is preferred when its key is set and its owner is allowed. The
                ' new-mode SQL has no owner filter, so this check is what limits that path to the
                ' allowed products.
                If IsNotEmpty(oVertrag.Key) AndAlso oVertrag.Owner.IsAnyOf(strAllowedFonds) Then
                    PossibleContracts.Add(oVertrag)
                ElseIf IsNotEmpty(oBeteiligung.Key) AndAlso oBeteiligung.Owner.IsAnyOf(strAllowedFonds) Then
                    PossibleContracts.Add(oBeteiligung)
                End If
            Next oRow
        End If

	End Sub

	''' <summary>
	''' Looks for earlier import bookings from the same payer that led to a contract. Columns 1 and
	''' 2 are the contract number and owner, and column 3 is the stored booking text.
	''' </summary>
	Public Sub TryAssign3(ByRef PossibleContracts As List(Of clRowIdentifier), strAllowedFonds As String())
		Dim oQuery As New clSQLQueryNew(enSqlFlags.None)
		oQuery.From.Table = DataBlock.TableMap.Item(xtbl.IB.TableID)
		oQuery.From.AddTable(xtbl.VT.Table, JOIN_TYPE.INNER_JOIN)
		oQuery.Fields.Add(DataBlock.FieldMap.Item(xtbl.IB.VertragsNr))
        oQuery.Fields.Add(DataBlock.FieldMap.Item(xtbl.VT.Owner))
		oQuery.Fields.Add(DataBlock.FieldMap.Item(xtbl.IB.BuchungsText))
		oQuery.Fields.Add(DataBlock.FieldMap.Item(xtbl.IB.BuchungsText))

		' The prefix is "ClientName|ClientNameExtension|", the same way TextContent begins.
		Dim strContent As String = String.Concat(ClientName, "|", ClientNameExtension, "|")

		' When a valuta date is known, only bookings whose valuta lies less than 100 days before
		' it are considered.
		If Valutadate IsNot Nothing Then
			oQuery.Where.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData(xtbl.IB.ValutaDatum, MakeDate(Me.Valutadate).AddDays(-100)), enClause_Operator.Clause_GreaterThan))
		End If
		oQuery.Where.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData(xtbl.IB.BuchungsText, strContent), enClause_Operator.Clause_StartsWith))
		oQuery.Where.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData(xtbl.VT.MgNr, Nothing), enClause_Operator.Clause_NotEqual))
		oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionIn(DataBlock.FieldMap.Item(xtbl.IB.FondsID), strAllowedFonds))
		oQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(xtbl.IB.ValutaDatum, False))

		Dim oList As clDataEngine.clGetListData = DataBlock.GetDataEngine.GetListNew(oQuery)
		Dim stripped As String = StripTextContent(Me.TextContent)
		For Each oRow As clRowData In oList.Rows
			' A candidate needs equal text after normalising both sides, not just the same prefix.
			If stripped = StripTextContent(oRow.Col3Text) Then
				PossibleContracts.Add(New clRowIdentifier(oRow.Col1Text, oRow.Col2Text, xtbl.VT.Table))
			End If
		Next
	End Sub


	''' <summary>
	''' Removes "|", converts to upper case, removes dates such as 1.2.23 or 01.02.2023, and then
	''' removes the configured pattern. "ABC|D|Rate 01.02.2023" becomes "ABCDRATE " before the
	''' pattern is applied.
	''' </summary>
	Private Shared Function StripTextContent(strIn As String) As String
		strIn = strIn.Replace("|", "").ToUpper()
		strIn = Regex.Replace(strIn, "\d{1,2}\.\d{1,2}\.\d{2,4}", "")
		Dim resultString As String = Regex.Replace(strIn, mdGlobals.Settings.DBProps.ImportAssignRegexPattern.Value, "")
		Return resultString
	End Function

	''' <summary>
	''' Display labels for the column codes of enFields. The keys are distinct, so Dictionary.Add
	''' does not throw.
	''' </summary>
	Public Shared Function GetKeywords() As Dictionary(Of String, String)

		Dim RC As New Dictionary(Of String, String)

		RC.Add("00", "<unbenutzt>")

		RC.Add("22", "Auftraggeber1")
		RC.Add("23", "Auftraggeber2")

		RC.Add("30", "Betrag")
		RC.Add("39", ("Währung"))

		RC.Add("31", "Betrag-Soll")
		RC.Add("38", "Auszug-Startsaldo")
		RC.Add("40", "Endsaldo")

		RC.Add("35", "Datum")
		RC.Add("36", "Datum Wert")

		RC.Add("37", "Textschlüssel")
		RC.Add("34", "Textschlüssel2")

		RC.Add("01", "Text1")
		RC.Add("02", "Text2")
		RC.Add("03", "Text3")
		RC.Add("04", "Text4")
		RC.Add("05", "Text5")
		RC.Add("06", "Text6")
		RC.Add("07", "Text7")
		RC.Add("08", "Text8")
		RC.Add("09", "Text9")
		RC.Add("0A", "Text10")
		RC.Add("0B", "Text11")
		RC.Add("0C", "Text12")
		RC.Add("0D", "Text13")
		RC.Add("0E", "Text14")
		RC.Add("0F", "Text15")
		RC.Add("0G", "Text16")

		RC.Add("11", "Auftragg. Konto")
		RC.Add("10", "Auftragg. BLZ")

		RC.Add("41", "EndToEnd-ID")
		RC.Add("42", "Buchungs-ID")
		RC.Add("43", "Sammler-ID")
		RC.Add("44", "Sammler-Buchung")

		RC.Add("51", "Empf. Konto")
		RC.Add("50", "Empf. BLZ")

		Return RC

	End Function
	Public Sub AttachProcess(strProcessID As String, strAttribute As String)
		Me.ProcessID = strProcessID
		Me.ProcessAttribute = strAttribute
	End Sub
	''' <summary>
	''' Loads the fund transactions whose field 60668 holds this import's key, sorted by field
	''' 60000.
	''' </summary>
	Public Function GetAllTransactions() As clFondsTransactionCollection

		Dim oQuery As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)

		oQuery.AddSimplePart("60668", Me.Key)

		Dim oSort As New clSQLQueryNew.clSortList()
		oSort.Add("60000", Nothing)
		Return New clFondsTransactionCollection(Me.DataBlock, oQuery, oSort)

	End Function
	''' <summary>
	''' A missing table ID defaults to "21", and any ID not in AccountingMandatorTables becomes
	''' "24".
	''' </summary>
	Public Shared Function QueryOpenTransactions(DataBlock As clDataBlock, Optional strTargetTable As String = Nothing) As DataTable

		If IsEmpty(strTargetTable) Then
			strTargetTable = "21"
		End If
		If Not TableMap.AccountingMandatorTables.Contains(strTargetTable) Then
			strTargetTable = "24"
		End If

		' For "21", the grouping column is chosen in SQL. When the two config parameters sum to 0,
		' rows are grouped by PR_Owner, otherwise by PR_Gesellschaft. Other tables group by their
		' key field.
		Dim strgroupBy As String = If(strTargetTable = "21",
			"CASE WHEN (SELECT SUM(Convert(INTEGER, PM_Value)) FROM config_PM_Parameters WHERE PM_Key = 'ImportAssignForMultipleProductsAtOnce' OR PM_Key = 'ImportAssignForMultipleProductsAtOnceOnly') = 0 THEN PR_Owner ELSE PR_Gesellschaft END",
			TableMap(strTargetTable).KeyField.RealFieldName)

		Dim strTable As String = TableMap(strTargetTable).SQLTableName

		Dim strOwnerVTID As String = TableMap(strTargetTable).KeyField.RealFieldName
		Dim strSQL As New XElement("SQL")
		strSQL.Add("
					  SELECT ProductOrCorporation, OpenCount = SUM(IsOpen), ParkedCount = SUM(IsParked)
						FROM
						(
							SELECT ProductOrCorporation = ")
		strSQL.Add(strgroupBy)
		strSQL.Add("
								, IsOpen   = CASE WHEN IB_Done  = 0 THEN 1 ELSE 0 END
								, IsParked = CASE WHEN IB_Error = 5 THEN 1 ELSE 0 END
							FROM ")
		strSQL.Add(strTable)
		strSQL.Add("
							LEFT JOIN Fonds_IB_ImportBuchungen ON IB_Owner = ")
		strSQL.Add(strOwnerVTID)
		' The LEFT JOIN keeps every row of the target table. Rows without an open import get NULL
		' in IB_Done and IB_Error, fall to the ELSE branches and count as 0. IB_Error 5 is the
		' stored value of enParked.
		strSQL.Add(" AND (IB_Error = 5 OR IB_Done = 0)
							{0}
						) data
						GROUP BY ProductOrCorporation
						ORDER BY (CASE WHEN SUM(IsOpen)>0 THEN 1 ELSE 0 END) DESC, 1 
				  ")
		' Groups with open imports come first, then the rest sorted by the first column. The {0}
		' placeholder receives the WHERE clause from the rights filter, or nothing.
		Dim strQuery As String = strSQL.Value

		Dim strWhere As String = mdGlobals.RightsManager.GetFilterCondition(strTargetTable)

		Return DataBlock.GetDataEngine.GetDataTableFromQuery(String.Format(strQuery, If(IsNotEmpty(strWhere), "WHERE " & clDataEngine.ParseWhereClause(DataBlock, strWhere, Nothing, Nothing), "")), True, Nothing, -1)


	End Function

	''' <summary>
	''' Forwards to the overload that takes the product's accounting mandator.
	''' </summary>
	<Obsolete("Use function with accountingmandator instead")>
	Public Shared Function CreateTransaction(Datablock As clDataBlock, oFonds As clFonds, oTransaction As clAccountTransaction, oPart As clSplitTransaction, lType As clAccountTransaction.enTextCodeType) As clRowIdentifier
		Return CreateTransaction(Datablock, oFonds.AccountingMandator, oTransaction, oPart, lType)
	End Function

	Public Shared Function CreateTransaction(Datablock As clDataBlock, oAccountingMandator As clAccountingMandator, oTransaction As clAccountTransaction, oPart As clSplitTransaction, lType As clAccountTransaction.enTextCodeType) As clRowIdentifier

		' The import amount is booked with the opposite sign, so a part of 100 becomes a
		' transaction value of -100.
		Dim factor As Decimal = -1

		Dim oFondsTrans As New clFondsTransaction(Datablock)

		oFondsTrans.TransactionText = mdToolsPrivate.Left(oPart.Text, 250)
		oFondsTrans.TransactionType = CInt(oPart.Konto)

		oFondsTrans.VertragsNr = oPart.VertragsNr
		oFondsTrans.TransactionFonds = oPart.Owner
		oFondsTrans.BeteiligungsNr = oPart.BeteiligungsNr

		oFondsTrans.TargetID = oPart.TargetID
		oFondsTrans.TargetOwner = oPart.TargetOwner

		'Betrag und Fremdwährung
		oFondsTrans.TransactionCurrency = oAccountingMandator.Currency
		' There are three cases. If the part's currency is the mandator currency, Summe is the
		' value and any other foreign currency is kept as secondary data. If only the part's
		' foreign currency is the mandator currency, the roles swap: with FremdSumme 90, Summe 100
		' and FremdKurs 1.1, the value is -90, the foreign value is -100 and the rate is 1/1.1.
		' Otherwise Summe is booked without foreign data.
		If oFondsTrans.TransactionCurrency = oPart.Waehrung Then
			'Primärwährung = Betrag
			oFondsTrans.TransactionValue = factor * oPart.Summe
			'Zweitwährung
			If IsNotEmpty(oPart.FremdWaehrung) AndAlso oPart.FremdWaehrung <> oFondsTrans.TransactionCurrency Then
				oFondsTrans.ForeignCurrency = oPart.FremdWaehrung
				oFondsTrans.ForeignRate = oPart.FremdKurs
				oFondsTrans.ForeignTrade = oPart.FremdUmrechnung
				If oPart.FremdSumme IsNot Nothing Then
					oFondsTrans.ForeignValue = factor * oPart.FremdSumme
				End If
			End If
		ElseIf oFondsTrans.TransactionCurrency = oPart.FremdWaehrung Then
			'Sekundärwährung = Betrag -> Primärwährung berechnen
			If oPart.FremdSumme Is Nothing Then
				Throw New mimevel.common.Exceptions.MimevelException("Splitbuchung hat keinen Wert in Fremdwährung - Abbruch")
			End If
			oFondsTrans.TransactionValue = factor * oPart.FremdSumme.Value
			oFondsTrans.ForeignCurrency = oPart.Waehrung
			If oPart.FremdKurs IsNot Nothing Then
				oFondsTrans.ForeignRate = 1 / oPart.FremdKurs
			End If
			oFondsTrans.ForeignTrade = oPart.FremdUmrechnung
			oFondsTrans.ForeignValue = factor * oPart.Summe
		Else
			oFondsTrans.TransactionValue = factor * oPart.Summe
		End If

		oFondsTrans.DocumentNo = oPart.BelegNr

		'Belegdatum
		If mdGlobals.Settings.DBProps.ImportValutaAsDocument.Value Then
			' The part's Belegdatum wins. Otherwise, depending on the setting, the valuta or the
			' execution date is used.
			oFondsTrans.DocumentDate = Coalesce(oPart.Belegdatum, oTransaction.Valutadate, oTransaction.Executiondate)
		Else
			oFondsTrans.DocumentDate = Coalesce(oPart.Belegdatum, oTransaction.Executiondate)
		End If

		'Buchungsdatum
		If mdGlobals.Settings.DBProps.ImportValutaAsValuta.Value Then
			oFondsTrans.TransactionDate = Coalesce(oPart.Valutadatum, oTransaction.Valutadate)
		Else
			oFondsTrans.TransactionDate = Coalesce(oPart.Valutadatum, oTransaction.Executiondate)
		End If

		oFondsTrans.TransactionContraAccount = MakeInt(oPart.GegenKonto)
		oFondsTrans.TransactionSet = 0

		oFondsTrans.VAT = oPart.USt
		oFondsTrans.TransactionSollBuchung = oTransaction.Key

		If mdGlobals.Settings.DBProps.GOBSModus.Value Then
			If String.IsNullOrEmpty(MakeText(oFondsTrans.TransactionText)) Then
				oFondsTrans.TransactionText = "<leer>"
			End If
			' This return comes before any open item, debit entry or save, so nothing is changed
			' for a zero amount.
			If oFondsTrans.TransactionValue = 0 Then
				'amounts with the 0 value can not be saved - valchanged-error
				Return Nothing
			End If
		End If

		If oPart.OPOSTrans IsNot Nothing Then
			Dim oOPOS As clOpos = oPart.OPOSTrans.GetOpos(Datablock)

			' The value is negative, so an open amount of 100 paid with a part of 100 drops to 0.
			oOPOS.OpenAmount += oFondsTrans.TransactionValue
			oOPOS.Save()

			'den OPOS als Quelle setzen, wenn Original OPOS
			Dim oOPOSQuelle = oOPOS.GetSourceTrans(Datablock)
			oOPOSQuelle.OposID = oOPOS.Key
			oOPOSQuelle.Save()

			oFondsTrans.OposID = oOPOS.Key
			' A return moves the SollBuchungsID from the source transaction to the new one and
			' declines the debit entry and its master. These changes are collected in oBulk and
			' saved together further down.
			If oPart.Retoure Then
				Dim oBulk As New clRowObjectsBulk

				Dim oSEQuelle = oOPOS.GetSourceTrans(Datablock)
				Dim oSollbuchungsid = oSEQuelle.SollBuchungsID
				oFondsTrans.SollBuchungsID = oSEQuelle.SollBuchungsID
				oSEQuelle.SollBuchungsID = Nothing
				oSEQuelle.SaveBulk(oBulk)

				If IsNotEmpty(oSollbuchungsid) Then
					Dim oSB As New clSollTransaction(Datablock, Datablock.QueryRow(New clRowIdentifier(oSollbuchungsid, oSEQuelle.Owner, "65"), False))
					oSB.TransactionState = clSollTransaction.enSollTransactionState.Declined
					oSB.SaveBulk(oBulk)

					If IsNotEmpty(oSB.ParentID) Then
						'master too
						With oSB.GetMaster
							.TransactionState = clSollTransaction.enSollTransactionState.Declined
							.SaveBulk(oBulk)
						End With
					End If
				End If

				'Alle Pläne mit dieser Transaktion auch löschen und alle die erst später aus dem Plan kommen auch complett löschen
				Dim oPPV = oSEQuelle.GetPaymentPlanValue(Datablock)

				If oPPV IsNot Nothing Then
					' The dialog answer 1000 only flags the payment plan value as a charge-back.
					' Any other answer reverses the source transaction, adds a correction forecast
					' item with the old amount, zeroes and locks the original value, and reorders
					' the contract's plan values.
					If ShowInfo(Nothing, _T("", Nothing), _T("", Nothing), _T("", Nothing), Nothing,
						{_Option("Zahlplanwert als Rücklastschrift makieren", 1000),
						 _Option("Buchung stornieren", 2000)},
						TaskDialog.TaskDialogIcon.Information, False, -1, -1) = 1000 Then

						' Flags is nullable and is set to 0 first, so SetBit has a number to work
						' on.
						If oPPV.Flags Is Nothing Then oPPV.Flags = 0
						oPPV.Flags = SetBit(oPPV.Flags, MakeInt(enPaymentPlanOverviewFlags.ChargeBack))
					Else


						Dim oFT As clFondsTransaction_new = Nothing
						oFT = oSEQuelle.CloneSpecial(clFondsTransaction_new.enFondsTransactionCloneMode.enCloneForStornoNegative)
						oSEQuelle.ParentID = oFT.ParentID


						oFT.Save(Datablock)

                        Dim oPPU As clPaymentPlanValue = oPPV.GetPaymentPlanItem.GetNewPaymentPlanForeCastItem
                        oPPU.Amount = oPPV.Amount
                        oPPU.Flags = 0
                        oPPU.Flags = SetBit(oPPU.Flags, MakeInt(enPaymentPlanOverviewFlags.Correction))
                        oPPU.Flags = SetBit(oPPU.Flags, MakeInt(enPaymentPlanOverviewFlags.AutoUpdateLocked))
                        oPPU.Save(Datablock)

                        oPPV.Amount = 0
						If oPPV.Flags Is Nothing Then oPPV.Flags = 0
						oPPV.Flags = SetBit(oPPV.Flags, MakeInt(enPaymentPlanOverviewFlags.Discarded))
						oPPV.Flags = SetBit(oPPV.Flags, MakeInt(enPaymentPlanOverviewFlags.AccelerationLocked))
						oPPV.Flags = SetBit(oPPV.Flags, MakeInt(enPaymentPlanOverviewFlags.AutoUpdateLocked))
						oPPV.Flags = SetBit(oPPV.Flags, MakeInt(enPaymentPlanOverviewFlags.ChargeBack))
						oPPV.Save(Datablock)
						mdPaymentPlanForecast.ReOrderPaymentPlanValues(Datablock, oPPV.GetContract)
					End If
				End If

				' When the purpose account link cannot be removed, only a message is shown. The
				' bulk save still runs.
				If clOpos.DeleteOPZK(oBulk, oOPOS.Row) = False Then
					Dim infoString = _TFKey("Die Verknüpfung zum Zweckkonto mit {0:N2}% / {1:N2}{2} aus dem Vertrag {3} kann nicht gelöst werden. Die Zweckkontoverbindung wird auch bei der nächsten Auszahlung benutzt.", "Die Verknüpfung zum Zweckkonto mit {0:N2}% / {1:N2}{2} aus dem Vertrag {3} kann nicht gelöst werden. Die Zweckkontoverbindung wird auch bei der nächsten Auszahlung benutzt. Falls Sie ein neues Bankkonto erfassen möchten, können Sie die Bankverbindung in der entsprechenden Zweckbankverbindung verändern.", oOPOS.Row.FieldData("6M803", Nothing).ValueDecimal, MakeDecimal(oSEQuelle.Value, Nothing), oSEQuelle.Currency, MakeText(oSEQuelle.BeteiligungsNr) & "/" & MakeText(oSEQuelle.VertragsNr))

					ShowInfo(TryCast(MainForm, Form), _T("", Nothing), infoString, Nothing, Nothing, Nothing, TaskDialog.TaskDialogIcon.Information, False, -1, -1)
				End If
				oBulk.Save(Datablock, Nothing, Nothing, True, Nothing)
			ElseIf IsNotEmpty(oPart.OPOSTrans.SollBuchungsID) Then

				'der OPOS war nur ein Zahlplanwert. Springe nun direkt auf bezahlt, da von OPOS bereits überwiesen
				If oPart.OPOSTrans.SollBuchung Is Nothing Then
					' The debit entry is loaded on demand when only its ID is known.
					oPart.OPOSTrans.SollBuchung = New clSollTransaction(Datablock, Datablock.QueryRow(New clRowIdentifier(oPart.OPOSTrans.SollBuchungsID, oPart.OPOSTrans.Owner, xtbl.SB.Table), False))
				End If
				oPart.OPOSTrans.SollBuchung.TransactionState = clSollTransaction.enSollTransactionState.Payed
				oPart.OPOSTrans.SollBuchung.Save(Datablock)
				If IsNotEmpty(oPart.OPOSTrans.SollBuchung.ParentID) Then
					'master too
					With oPart.OPOSTrans.SollBuchung.GetMaster
						.TransactionState = clSollTransaction.enSollTransactionState.Payed
						.Save(Datablock)
					End With
				End If
			End If
		End If

		'Den Sollposten, falls vorhanden als bezahlt kennzeichnen
		If oPart.SollTrans IsNot Nothing Then
			With oPart.SollTrans
				.TransactionState = clSollTransaction.enSollTransactionState.Payed
				.Save(Datablock)
				If IsNotEmpty(.ParentID) Then
					'master too
					With .GetMaster
						.TransactionState = clSollTransaction.enSollTransactionState.Payed
						.Save(Datablock)
					End With
				End If
			End With
		End If

		Call oFondsTrans.Save()

		Return oFondsTrans.Identifier

	End Function
	''' <summary>
	''' Books the full amount and text to the mandator's park account and marks the import as done
	''' and parked. Without a park account, an error is shown and nothing is changed.
	''' </summary>
	Public Sub Park()
		Dim oAccountingMandator As New clAccountingMandator(Me.DataBlock, Coalesce(Me.FondsID, Me.Owner))

		If oAccountingMandator.ParkAccount Is Nothing Then
			ShowError(_TF("Fehler: Das Parkkonto für das Produkt {0} wurde nicht eingetragen!", Me.Owner))
			Return
		End If
		Dim oPart As New clSplitTransaction
		oPart.Owner = oAccountingMandator.Key

		oPart.Konto = oAccountingMandator.ParkAccount
		oPart.GegenKonto = Me.GegenKonto
		oPart.Text = Me.TextContent
		oPart.Summe = Me.Amount

		CreateTransaction(Me.DataBlock, oAccountingMandator, Me, oPart, clAccountTransaction.enTextCodeType.enOthers)
		Me.Done = True
		Me.ErrorMsg = enImportErrors.enParked
		Me.Save()

	End Sub

	''' <summary>
	''' Only parked imports are handled. The first linked fund transaction without an open item is
	''' used. If it is read-only, the last one is tried instead.
	''' </summary>
	Public Sub UnPark()

		If Me.ErrorMsg = enImportErrors.enParked Then
			Dim oQuery As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
			Dim oSort As New clSQLQueryNew.clSortList()
			oQuery.AddSimplePart(xtbl.BD.ImportBuchungsID, Me.Key)
			oQuery.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(DataBlock.FieldMap(xtbl.BD.OPOS)))
			oSort.Add(New clSQLQueryNew.clSortList.clSortListEntry(DataBlock.FieldMap.Item(xtbl.BD.BelegDatum), True))
			oSort.Add(New clSQLQueryNew.clSortList.clSortListEntry(DataBlock.FieldMap.Item(xtbl.BD.ID), False))
			Dim oList As New clFondsTransactionCollection(DataBlock, oQuery, oSort)

			If oList.Count = 0 Then
				Throw New mimevel.common.Exceptions.MimevelException("Für diese Importbuchung ist kein durchlaufender Posten vorhanden.")
			End If

			Dim oFT As clFondsTransaction_new = oList(0)
            If oFT.IsReadonly Then
                oFT = oList(oList.Count - 1)
            End If

            With oFT
                ' A read-only transaction is reversed by saving a negative cancellation copy, and
                ' an editable one is deleted. The import then counts as open again.
                If .IsReadonly Then
                    .CloneSpecial(clFondsTransaction_new.enFondsTransactionCloneMode.enCloneForStornoNegative).Save()
                Else
                    .Delete()
                End If
            End With

            Me.Done = False
            Me.ErrorMsg = enImportErrors.enNoError
            Me.Save()

        End If
	End Sub

End Class

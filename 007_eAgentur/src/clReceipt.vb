' Represents a stored receipt document in one of the tables "27", "28" or "55", whose columns are
' bound through FieldIDs attributes listing one field ID per table. Factory picks a subclass by
' recipient table, and each subclass fixes TableID. Document content is either held in a clBLOB
' created by SetDefaults or referenced by a file path in Datei. Save first deletes other
' non-invalidated rows with the same internal key and owner, saves through the base class, then
' creates an inbox entry for table "28" or "55" receipts when none exists yet. Document numbers
' come from an existing row with the same internal key or from clReceiptCounter.
Imports eAgentur.clRowData
Imports System.IO
Imports mimevel.common.Exceptions
Imports mimevel.common

Public Class clReceipt
    Inherits clRowObjectsBase

Public Const SinglePrintSuffix As String = "SP"
''' <summary>
''' Set only through PublishDate and passed as Published to the inbox item created in Save.
''' </summary>
Private mdPublishDate As Date?

Private mstrTableID As String

<mdColumnStyle.NoColumn>
Public Overrides ReadOnly Property TableID As String
Get
' Uses the cached ID first, then the row's table; with neither it throws, so a clReceipt made with
' New() and no row cannot use any member that depends on TableID.
If String.IsNullOrEmpty(mstrTableID) AndAlso Row IsNot Nothing Then
	mstrTableID = Row.Table.TableID
End If
If String.IsNullOrEmpty(mstrTableID) Then
	Throw New MimevelException("clReceipt nicht direkt erzeugen. Factory() benutzen")
End If
Return mstrTableID
End Get
End Property

    Public Sub New()

        ' Every constructor sets this False, so GenerateDocumentNumber returns "" for a receipt
        ' with no stored number unless a caller sets it True first.
        NewNumberAllowed = False

    End Sub

    Public Sub New(ByVal Datablock As clDataBlock)
        MyBase.New(Datablock)

        NewNumberAllowed = False

    End Sub

    Public Sub New(ByVal Datablock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(Datablock, oRow)

        NewNumberAllowed = False

mstrTableID = oRow.Table.TableID

End Sub

Public Shared Function Factory(DataBlock As clDataBlock, strRecipientTableID As String) As clReceipt
' Contract-related recipients "20" and "80" both lead to table "28"; any unlisted recipient table
' returns Nothing.
Select Case strRecipientTableID
Case "50" 'Betreuer
	Return New clReceipt_BE(DataBlock)
Case "20" 'Vertrag
	Return New clReceipt_VT(DataBlock)
Case "21" 'Projekt/Veranstaltung
	Return New clReceipt_PR(DataBlock)
Case "80" 'Bauno & Netz
	Return New clReceipt_BN(DataBlock)
Case Else
	Return Nothing
End Select
End Function


Public Overrides Sub SetDefaults()
CreatedBy = User.UserID
Created = Today
TypOwner = Settings.DBProps.UID.Value

' DocumentData, DocumentDataType and the file helpers dereference BLOB, so moBlob must be set here
' or by the caller before they are used.
moBlob = New clBLOB

End Sub

<mdColumnStyle.NoColumn>
Public Property NewNumberAllowed As Boolean

''' <summary>
''' The three IDs follow the table order "27", "28", "55", as their prefixes show.
''' </summary>
<FieldIDs("27000", "28000", "55000")>
<mdColumnStyle.NoColumn>
Public Property ID As String
<FieldIDs("27800", "28800", "55800")>
<mdColumnStyle.ColumnStyle("Beleg-Nr", "", -1, "")>
Public Property DocumentNumber As String
<mdColumnStyle.ColumnStyle("Vertrag", "", -1, "")>
Public ReadOnly Property VertragsNr As String
Get
' Only contract receipts (table "28") expose AssociatedID as a contract number.
Return If(TableID = "28", AssociatedID, String.Empty)
End Get
End Property
<mdColumnStyle.ColumnStyle("Produkt", "", -1, "")>
Public ReadOnly Property Produkt As String
Get
Return If(IsOneOf(TableID, "28", "27"), Owner, String.Empty)
End Get
End Property


<FieldIDs("27621", "28620", "55650")>
<mdColumnStyle.NoColumn>
Public Overridable Property AssociatedID As String

<FieldIDs("27804", "28804", "55804")>
<mdColumnStyle.ColumnStyle("Betreff", "", -1, "")>
Public Property Subject As String
<FieldIDs("27809", "28809", "55811")>
<mdColumnStyle.ColumnStyle("Belegdatum", "", -1, "")>
Public Property DocumentDate As Date?
<FieldIDs("27808", "28808", "55808")>
<mdColumnStyle.ColumnStyle("Ungültig", "", -1, "")>
Public Property Invalidated As Date?
<FieldIDs("27903", "28903", "55903")>
<mdColumnStyle.ColumnStyle("Erstellt am", "", -1, "")>
Public Property Created As Date
<FieldIDs("27904", "28904", "55904")>
<mdColumnStyle.ColumnStyle("Erstellt von", "", -1, "")>
Public Property CreatedBy As String
<FieldIDs("27656", "28656", "55656")>
<mdColumnStyle.NoColumn>
Public Property Typ As Integer

<mdColumnStyle.ColumnStyle("Belegart", "", -1, "")>
Public ReadOnly Property ReceiptType As String
Get
' A Static local in an instance member is kept per object, so each receipt caches type texts
' separately; the text is field "56800" of the row whose "56000" equals Typ.
Static lookups As Dictionary(Of Integer, String)
If lookups Is Nothing Then lookups = New Dictionary(Of Integer, String)

If Not lookups.ContainsKey(Typ) Then
	lookups(Typ) = MakeText(DataBlock.GetDom("56800", enDOMFunction.DOMFirst, DomCond("56000", MakeText(Typ))))
End If

Return lookups(Typ)
End Get
End Property

<FieldIDs("27756", "28756", "55999")>
<mdColumnStyle.NoColumn>
Public Property TypOwner As String
<FieldIDs("27802", "28802", "55802")>
<mdColumnStyle.NoColumn>
Public Property DocumentData As Byte()
Get
Return BLOB.BinaryData
End Get
Set(ByVal value As Byte())
BLOB.BinaryData = value
End Set
End Property
<FieldIDs("27007", "28007", "55007")>
<mdColumnStyle.NoColumn>
Public Property Datei As String
<FieldIDs("27803", "28803", "55803")>
<mdColumnStyle.NoColumn>
Public Property DocumentDataType As String
Get
Return BLOB.MimeType
End Get
Set(ByVal value As String)
BLOB.MimeType = value
End Set
End Property

<FieldIDs("27807", "28807", "55807")>
<mdColumnStyle.NoColumn>
Public Property InternalKey As String

''' <summary>
''' Only table "55" has IDs for these two fields.
''' </summary>
<FieldID("55809")>
<mdColumnStyle.NoColumn>
Public Property Uploaded As Date?
<FieldID("55810")>
<mdColumnStyle.NoColumn>
Public Property UploadID As String

<FieldIDs("27812", "28812", "55812")>
<mdColumnStyle.ColumnStyle("Transaktion", "", -1, "")>
Public Property Transaction As Integer

'Finale Eigenschaften
Public moBlob As clBLOB
<mdColumnStyle.NoColumn>
Public ReadOnly Property BLOB As clBLOB
Get
Return moBlob
End Get
End Property

<mdColumnStyle.NoColumn>
Friend WriteOnly Property PublishDate As Date?
Set(value As Date?)
mdPublishDate = value
End Set
End Property

''' <summary>
''' Stores the result back into DocumentNumber and passes bIncrement True, so drawing a new number
''' advances the counter.
''' </summary>
Public Function GenerateDocumentNumber(dStichtag As Date) As String
DocumentNumber = GenerateDocumentNumber(DataBlock, NewNumberAllowed, Typ, DocumentNumber, TableID, InternalKey, dStichtag, True)

Return DocumentNumber

End Function


Friend Shared Function GenerateDocumentNumber(oDataBlock As clDataBlock, bNewNumberAllowed As Boolean, nType As Integer, strDocumentNumber As String, strTableID As String, strInternalKey As String, dStichtag As Date, bIncrement As Boolean) As String

' A number already present is returned unchanged. Otherwise for table "28" the query reads "28800"
' where "28807" equals the internal key, matching the DocumentNumber and InternalKey fields; only
' the first cell of the result is used.
If String.IsNullOrEmpty(strDocumentNumber) Then
If strTableID <> "" Then
	Dim oSQLQuery As New clSQLQuery(oDataBlock)

	If strTableID = "7Q" Then
		oSQLQuery.AddField("7Q815")
		oSQLQuery.AddSimpleWhereClause("7Q813", strInternalKey)
		oSQLQuery.AddSimpleWhereClause("7Q809", False)
	Else
		oSQLQuery.AddField(strTableID & "800")
		oSQLQuery.AddSimpleWhereClause(strTableID & "807", strInternalKey)
	End If

	Dim datax As Object(,) = oDataBlock.GetDataEngine.GetListFromQuery(oSQLQuery)
	If datax IsNot Nothing Then strDocumentNumber = mdTypes.MakeText(datax(0, 0))
End If

If String.IsNullOrEmpty(strDocumentNumber) Then
	' Without permission an unresolved number yields "" rather than a counter value.
	If bNewNumberAllowed Then
		strDocumentNumber = clReceiptCounter.GetNextNumber(oDataBlock, nType, dStichtag, bIncrement)
	Else
		Return ""
	End If
End If
End If

Return strDocumentNumber
End Function

Public Overrides Function Save(Optional strUserName As String = Nothing) As String

'delete existing
Dim oSQLQuery As New clSQLQuery(DataBlock)
' Matches rows by internal key ("807") and owner ("999") whose invalidation date ("808") is null.
oSQLQuery.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECT
oSQLQuery.AddField(TableID & "000")

oSQLQuery.AddSimpleWhereClause(TableID & "807", InternalKey)
oSQLQuery.AddSimpleWhereClause(TableID & "999", Owner)
oSQLQuery.AddSimpleWhereClause(TableID & "808", Nothing, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_IS)


Dim data As Object(,) = DataBlock.GetDataEngine.GetListFromQuery(oSQLQuery)
If data IsNot Nothing Then
For i As Integer = LBound(data) To UBound(data)
	Dim oID As New clRowIdentifier(MakeText(data(i, 0)), Owner, DataBlock.TableMap(TableID))

	' The receipt's own row is skipped, so every other valid copy is deleted before saving.
	If Row Is Nothing OrElse Not Row.Identifier.Equals(oID) Then
		DataBlock.SetUniqueID(oID)

		clDataEngine.DeleteDataRecursive(DataBlock, DataBlock.GetRow(oID))
	End If
Next

End If

Dim strID = MyBase.Save(strUserName)

' Failures while creating the inbox entry are only logged, so the saved ID is still returned.
Try
If Identifier.TableID = "27" Then Exit Try 'Kein EM-Inbox für Projektanträge...
Dim oRecipient As New clRowIdentifier
Select Case Identifier.TableID
	Case "28"
		' Uses field "20610" of the contract whose "20000" is AssociatedID and whose "20999" is
		' Owner, falling back to AssociatedID when that value is empty.
		oRecipient.Key = Coalesce(MakeText(DataBlock.GetDomFirst("20610", New String()() {New String() {"20000", AssociatedID}, New String() {"20999", Owner}})), AssociatedID)
		oRecipient.TableID = "10"
		oRecipient.Owner = xtbl.KU.Table.DefaultOwner
	Case "55"
		oRecipient.Key = AssociatedID
		oRecipient.TableID = "50"
		oRecipient.Owner = Owner
End Select

Dim sql As New clSQLQueryNew(xtbl.EM.Table, enSqlFlags.None)
' Counts inbox rows already pointing at this receipt for this recipient; any hit skips creation,
' so repeated saves add no second entry.
sql.Fields.Add(New clSQLQueryNew.clGroupFunctionField("7J000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
sql.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(Identifier, "7J800", "7J801", "7J802"))
sql.Where.AddSimplePart("7J803", oRecipient.Key)
If DataBlock.DataEngine.GetBoolFromQuery(sql) Then Exit Try 'Es ist schon ein EM-Eintrag vorhanden

Dim oNewInboxItem As clInboxItem = New clInboxItem(DataBlock) With {
		.Target = Identifier,
		.Recipient = oRecipient,
		.Subject = Subject,
		.Deleted = Date.Today.AddDays(Settings.DBProps.ArchiveDeleteDocumentAfterDays.Value),
		.Published = mdPublishDate
	}

oNewInboxItem.Save()
Catch ex As Exception
LogError($"Error on create EM-Data for Receipt {strID}", ex.Message, ex.StackTrace)
End Try

Return strID

End Function

Public Function GetFileName(strUniqueName As String, strType As String) As String
Return GetFileName(strUniqueName, strType, DocumentNumber, InternalKey, New clRowIdentifier(Key, Owner, TableID))
End Function

Friend Shared Function GetFileName(strUniqueName As String, strType As String, strDocumentNumber As String, strInternalKey As String, oId As clRowIdentifier) As String

' Trimming the dot makes ".pdf" and "pdf" give the same extension.
strType = strType.TrimStart("."c)

' Number "B1", table "28", unique name "x" and key "k1" give "B1_28_x_k1"; with key "abcx", which
' EndsWithCI matches, the name part is dropped: "B1_28_abcx".
Dim strLocalName As String = strDocumentNumber & "_" & oId.TableID & If(strInternalKey.EndsWithCI(strUniqueName), "", "_" & strUniqueName) & "_" & strInternalKey

If clArchiveStorage.GetArchiveStorageProvider(enArchiveStorageTarget.Receipt).IsRealFilesystem Then
' Files go into a year-month subfolder of today under ReceiptsPath, or its default when empty; if
' CheckPath fails, an empty string is returned.
Dim strSubFokder As String = Date.Today.ToString("yyyyMM")
Dim strPath As String = Settings.DBProps.ReceiptsPath.FixedPathValue
If String.IsNullOrEmpty(strPath) Then strPath = Settings.DBProps.ReceiptsPath.GetDefaultValue()
strPath = FixPath(strPath & strSubFokder & System.IO.Path.DirectorySeparatorChar)
If CheckPath(strPath) Then
	Return strPath & BeautifyName(strLocalName) & "." & strType
Else
	Return String.Empty
End If
Else
Return clArchiveStorage.FormatFinalStorageFileName(New clRowIdentifier(oId), strLocalName, strType)
End If

End Function

Public Function GetTemporaryFileFromBlob(forceCopy As Boolean) As mdTools.clTemporaryFile
' BLOB content takes precedence over Datei; with neither, a temporary file is created from
' Nothing.
If Not BLOB.Empty Then
Dim mdTempFile = New mdTools.clTemporaryFile(DocumentDataType, True)

File.WriteAllBytes(mdTempFile, BLOB.BinaryData)

Return mdTempFile

ElseIf Not String.IsNullOrEmpty(Datei) Then
' Without forceCopy the existing file is wrapped in place; with it, the content is copied to a new
' temporary file that keeps the original extension.
If Not forceCopy Then
	Return mdTools.clTemporaryFile.CreateFromFile(Datei, False)
Else
	Dim mdTempFile = New mdTools.clTemporaryFile(Path.GetExtension(FixPath(Datei)), True)

	File.Copy(FixPath(Datei), mdTempFile, True)

	Return mdTempFile
End If
Else
Return mdTools.clTemporaryFile.CreateFromFile(Nothing, False)
End If
End Function

Public Function GetAsStream() As Stream
' Same order as GetTemporaryFileFromBlob: BLOB first, then the archive file, else Nothing.
If Not BLOB.Empty Then
Return BLOB.Stream
ElseIf IsNotEmpty(Datei) Then
Return clArchiveStorage.OpenArchiveFileStreamForReading(FixPath(Datei), True)
Else
Return Nothing
End If
End Function


Public Class clReceipt_BE
Inherits clReceipt

Public Overrides ReadOnly Property TableID As String
Get
	Return "55"
End Get
End Property
Public Sub New(ByVal Datablock As clDataBlock)
MyBase.New(Datablock)

End Sub
End Class

Public Class clReceipt_VT
Inherits clReceipt

Public Overrides ReadOnly Property TableID As String
Get
	Return "28"
End Get
End Property
Public Sub New(ByVal Datablock As clDataBlock)
MyBase.New(Datablock)

End Sub
End Class

Public Class clReceipt_BN
Inherits clReceipt

''' <summary>
''' Shares table "28" with clReceipt_VT but binds AssociatedID to field "28680" instead of "28620".
''' </summary>
Public Overrides ReadOnly Property TableID As String
Get
	Return "28"
End Get
End Property
Public Sub New(ByVal Datablock As clDataBlock)
MyBase.New(Datablock)

End Sub

<FieldID("28680")>
<mdColumnStyle.NoColumn>
Public Overrides Property AssociatedID As String
End Class

Public Class clReceipt_PR
Inherits clReceipt

Public Overrides ReadOnly Property TableID As String
Get
	Return "27"
End Get
End Property
Public Sub New(ByVal Datablock As clDataBlock)
MyBase.New(Datablock)

End Sub
End Class

End Class

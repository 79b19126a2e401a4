' Builds a bindable list of code modules read from database records, with one or more entries per
' record, for a fixed set of field IDs, and lets each entry load, save, create and delete its
' content. The constructor runs one query per field ID from GetFields and passes each returned row
' to clCode.Factory, which decides how many items a row yields and what their names and code types
' are. Items built without content keep Filled False until GetCode or GetList passes a freshly
' queried row to FillContent. FillContent turns the stored value into text according to the field
' and report type, then detects the language and class name. Save writes text back, through
' clCustomForm XML for table 91 and as a plain field value for other tables, and the second
' Factory creates a new record from a module name such as "9H_Name.java".
Imports mimevel.xtBase
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq


Partial Public Class clCodeItems
    Inherits clBindingListView(Of clCode)

    ''' <summary>
    ''' Code type of the hidden items that list the fields a report uses. Factory creates them only
    ''' when bIncludeHiddenItems is set. For these items FillContent puts an XML field list into
    ''' Code and the plain entries into moList.
    ''' </summary>
    Public Const cstrTypeUsedFields = "ReportUsedFields"

    ''' <summary>
    ''' Runs one query per field ID from GetFields(False), in that order, against the table that
    ''' Datablock.FieldMap assigns to that field. Each query always selects the key and owner
    ''' columns, so every row can be identified and reloaded later. With bLazyFill the content
    ''' columns of 90800, 90003 and 91001 are left out, so their text is fetched later through
    ''' GetCode or GetList. dtModifiedSince limits every table except 93 to rows changed at or after
    ''' that date.
    ''' </summary>
    Public Sub New(Datablock As clDataBlock, bLazyFill As Boolean, Optional ByVal bIncludeHiddenItems As Boolean = False, Optional ByVal dtModifiedSince As Date? = Nothing)
        For Each strFieldID In GetFields(False)
            Dim oSql = New clSQLQueryNew()
            oSql.From.Table = Datablock.FieldMap(strFieldID).Table
            oSql.Fields.Add(oSql.From.Table.KeyField)
            oSql.Fields.Add(oSql.From.Table.OwnerField)
            'Vorher hat der Viewer mit Vorversion eine "91046" benötigt, da aber der AllowReadOnSelectableParts bei Reportfelden bereits seit 2009 true ist wird das Feld nun nicht mehr benötigt.
            'Für die bLazyFill Ansicht den Inhalt erst beim Aufruf laden
            If Not bLazyFill OrElse Not strFieldID.IsAnyOf("90800", "90003", "91001") Then
                oSql.Fields.Add(strFieldID)
            ElseIf bLazyFill = False Then
                If strFieldID = "90800" Then
                    oSql.Fields.AddRange(xtbl.RE.Table.Fields)
                ElseIf strFieldID = "91001" Then
                    oSql.Fields.Add("91001")
                    oSql.Fields.Add("91802")
                End If
            End If

            ' Adds the columns that Factory and FillContent read for each field (the name columns
            ' 90001, 9H800, 9E800 and A2814, the report type 90801 and the form type 91802), plus
            ' per-field row filters.
            Select Case strFieldID
                Case "90800"
                    oSql.Fields.Add("90001")
                    oSql.Fields.Add("90801")
                    oSql.Fields.Add("90821") 'HTML Header
                    ' Only rows whose report type is in this list are returned for 90800. Factory
                    ' builds items for only some of these types, so rows of the other listed types
                    ' yield no items.
                    oSql.Where.AddSimplePart("90801", New enReportType() {enReportType.enRT_ActiveReports, enReportType.enRT_Word, enReportType.enRT_MetaReport, enReportType.enRT_Query, enReportType.enRT_HTMLMerge, enReportType.enRT_ActivePageReports, enReportType.enRT_SelectReport}, enClause_Operator.Clause_IN)
                Case "90003"
                    oSql.Fields.Add("90001")
                    oSql.Fields.Add("90801")
                    oSql.Fields.Add("90821") 'HTML Header
                Case "90821"
                    oSql.Fields.Add("90001")
                    oSql.Fields.Add("90801")
                    ' Rows of Word reports get no 90821 item.
                    oSql.Where.AddSimplePart(New clRowData.clFieldData(Datablock.FieldMap("90801"), enReportType.enRT_Word), enClause_Operator.Clause_NotEqual)
                Case "93001"
                    ' Table 93 rows are limited to those whose 93000 value is "InternalCode".
                    oSql.Where.AddSimplePart(Datablock.FieldMap("93000"), "InternalCode")
                Case "62001"
                    oSql.Fields.Add("62001")
                Case "9H801"
                    oSql.Fields.Add("9H800")
                Case "91001"
                    oSql.Fields.Add("91802")
                Case "9E805"
                    oSql.Fields.Add("9E800")
                    ' Rows with an empty SQL column are not fetched for 9E805 and A2813.
                    oSql.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("9E805"))
                Case "A2813"
                    oSql.Fields.Add("A2814")
                    oSql.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("A2813"))
            End Select
            ' The date column name comes from the table prefix. For example, field 62001 filters
            ' on 62907 >= dtModifiedSince. Table 93 is left unfiltered.
            If dtModifiedSince.HasValue AndAlso Not strFieldID.Left(2).IsAnyOf("93") Then
                'Vorher wurde die Spalte nicht übertragen! => Falsche Datumsstempel im Cloud Record
                oSql.Where.AddSimplePart(strFieldID.Left(2) & "907", dtModifiedSince.Value, enClause_Operator.Clause_EqualorGreater)
            End If
            ' Each field's query and item building is traced separately under its field ID.
            Using mdTracer.TraceTimed("clCodeItems:New", strFieldID)
                For Each oRow In Datablock.GetDataEngine.GetListNew(oSql).Rows 'Cloud
                    If oRow IsNot Nothing Then
                        ' One row can yield zero, one or several items, depending on the field and
                        ' report type handled in Factory.
                        AddRange(clCode.Factory(oRow, strFieldID, bIncludeHiddenItems))
                    End If
                Next
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Returns the field IDs whose columns hold code. The first two characters of each ID are the
    ''' table ID; for example, "9H801" belongs to table 9H. With bSaveAble True the list leaves out
    ''' 90800, so Saveable, Save and Delete treat items of that field as read-only.
    ''' </summary>
    Public Shared Function GetFields(bSaveAble As Boolean) As String()
        'Die Reihenfolge ist wichtig
        'Struktur immer [tabid]0[feldid]
        If bSaveAble Then
            Return {"33001", "59800", "62001", "90003", "91001", "93001", "90821", "9H801", "9E805", "A2813"}
        Else
            Return {"33001", "59800", "62001", "90800", "90003", "91001", "93001", "90821", "9H801", "9E805", "A2813"}
        End If
    End Function

    ''' <summary>
    ''' Builds "Table/Key" for each item and returns the first item, in list order, whose string
    ''' starts with strModule, ignoring case. Returns Nothing when none matches. For example, an
    ''' item of table 91 with key "ABC" matches both "91/a" and "91/ABC".
    ''' </summary>
    Public Function FindModuleByName(strModule As String) As clCode
        Return BaseList.Where(Function(x) (x.Table & "/" & x.Identifier.Key).StartsWithCI(strModule)).Select(Function(x) x).FirstOrDefault
    End Function

    ''' <summary>
    ''' Reads the code text of FieldID from the row and derives its language and file suffix from
    ''' that text.
    ''' </summary>
    Private Shared Function GetSuffixFromCode(oRow As clRowData, FieldID As String, Optional strDefaultCodeType As String = "VB.NET") As (CodeType As String, Suffix As String)

        If oRow.ContainsField(FieldID) = False Then Return GetSuffixFromCode(strDefaultCodeType)
        Return GetSuffixFromCode(If(oRow.ContainsField(FieldID) = True, oRow.FieldData(FieldID).ValueString, ""), strDefaultCodeType)
    End Function

    ''' <summary>
    ''' Maps the detected language to a file suffix: "VB.NET" gives ".vb", "C#" gives ".cs" and
    ''' "Java" gives ".java". Any other result, such as an undetected code with default "XML", keeps
    ''' its name and gets an empty suffix.
    ''' </summary>
    Friend Shared Function GetSuffixFromCode(strCode As String, Optional strDefaultCodeType As String = "VB.NET") As (CodeType As String, Suffix As String)
        Dim strCodeType = GetLanguageByCode(strCode, strDefaultCodeType)

        Dim Suffix As String = ""

        Select Case strCodeType
            Case "VB.NET"
                Suffix = ".vb"
            Case "C#"
                Suffix = ".cs"
            Case "Java"
                Suffix = ".java"
                strCodeType = "Java"
        End Select

        Return (CodeType:=strCodeType, Suffix:=Suffix)
    End Function

    ''' <summary>
    ''' Returns the language of the argument code
    ''' </summary>
    ''' <param name="strCode">Code whose language to detect</param>
    ''' <param name="defaultLanguageCode">If the language cannot be detected that language will be returned. It defaults to "VB.NET".</param>
    ''' <returns>The CodeType of strCode like "Java", "C#" or "VB.NET"</returns>
    Friend Shared Function GetLanguageByCode(strCode As String, Optional defaultLanguageCode As String = "VB.NET") As String
        ' Markers are checked in a fixed order and case-insensitively. Java wins over C#, and C#
        ' wins over VB.NET, so text containing both "//java" and "'vb" counts as Java. The VB test
        ' is a plain substring test: an apostrophe directly followed by "vb" anywhere in the text
        ' is enough. Text without any marker returns the default.
        If strCode.ContainsCI("//java") OrElse strCode.ContainsCI("// java") OrElse strCode.ContainsCI("/*pure-java*/") OrElse strCode.ContainsCI("/*J*///") Then
            Return "Java"
        ElseIf strCode.ContainsCI("//c#") Then
            Return "C#"
        ElseIf strCode.ContainsAnyOfCI("'vb", "'VB.NET") Then
            Return "VB.NET"
        Else
            Return defaultLanguageCode
        End If
    End Function

    Partial Public Class clCode
        ''' <summary>
        ''' Record the item belongs to. Table, Save, Delete and the reloads in GetCode and GetList
        ''' all use it.
        ''' </summary>
        Public Identifier As clRowIdentifier
        ''' <summary>
        ''' Field ID from GetFields. It selects the branch taken in FillContent, Save and
        ''' SetDefault, and Saveable checks it.
        ''' </summary>
        Public FieldID As String
        ''' <summary>
        ''' File-like display name such as "91_Invoice.vb", built by Factory from the table ID, key
        ''' or report name and a suffix.
        ''' </summary>
        <mdColumnStyle.NoColumn>
        Public Property Name As String
        <mdColumnStyle.ColumnStyle("Icon", "", 20, "")>
        Public ReadOnly Property Icon As Image
            Get
                ' The icon key is IconName followed by ",16". When IconName is Nothing, the key is
                ' just ",16".
                Return mdGlobals.IconStore.GetImage(IconName & ",16", 16, clIconStore.enIconState.NormalIcon)
            End Get
        End Property
        ''' <summary>
        ''' Only the listed code types have an icon name. UsedFields items and any other type get
        ''' Nothing.
        ''' </summary>
        <mdColumnStyle.NoColumn>
        Public ReadOnly Property IconName As String
            Get
                Select Case CodeType
                    Case "VB.NET"
                        Return "code_vbnet"
                    Case "C#"
                        Return "code_csharp"
                    Case "SQL"
                        Return "code_sql"
                    Case "XML"
                        Return "code_xml"
                    Case "HTML"
                        Return "code_html"
                    Case "Java"
                        Return "code_java"
                    Case "JSON"
                        Return "code_json"
                    Case "JSX"
                        Return "code_jsx"
                    Case Else
                        Return Nothing
                End Select
            End Get
        End Property
        ''' <summary>
        ''' Table ID of the record, such as "91". Save picks its branch from this value.
        ''' </summary>
        <mdColumnStyle.ColumnStyle("Table", "", 20, "")>
        Public ReadOnly Property Table As String
            Get
                Return Identifier.Table.TableID
            End Get
        End Property
        ''' <summary>
        ''' True only for fields in GetFields(True), so items of field 90800 are never saveable.
        ''' </summary>
        <mdColumnStyle.NoColumn>
        Public ReadOnly Property Saveable As Boolean
            Get
                Return mdTools.IsOneOf(Me.FieldID, clCodeItems.GetFields(True))
            End Get
        End Property
        ''' <summary>
        ''' Drops the table ID and underscore, so "91_Invoice.vb" becomes "Invoice.vb". A name
        ''' exactly three characters long gives an empty string, and a shorter one throws.
        ''' </summary>
        <mdColumnStyle.ColumnStyle("Name", "", 250, "")>
        <mdColumnStyle.Searchable>
        Public ReadOnly Property Friendlyname As String
            Get
                Return Name.Substring(3)
            End Get
        End Property

        Private mstrCode As String = Nothing

        ''' <summary>
        ''' The setter rewrites a fixed set of older type references to their current names,
        ''' case-insensitively, before storing. Any code loaded or saved through this property
        ''' therefore carries the new names.
        ''' </summary>
        Public Property Code As String
            Get
                Return mstrCode
            End Get
            Set(value As String)
                ' For example, "ucPrinterCombo.Print" becomes "clPrintJob.Print".
                If value.ContainsCI("ucPrinterCombo.") Then value = value.ReplaceCI("ucPrinterCombo.", "clPrintJob.")
                If value.ContainsCI("ucDataGridView.ColumnStyle") Then value = value.ReplaceCI("ucDataGridView.ColumnStyle", "ColumnStyle")
                If value.ContainsCI("ucDataGridView.NoColumn") Then value = value.ReplaceCI("ucDataGridView.NoColumn", "NoColumn")
                If value.ContainsCI("ucDataGridView.OptIn") Then value = value.ReplaceCI("ucDataGridView.OptIn", "OptIn")
                If value.ContainsCI("ucDataGridView.ICheckableRow") Then value = value.ReplaceCI("ucDataGridView.ICheckableRow", "ICheckableRow")
                If value.ContainsCI("frmImport.clImportRights") Then value = value.ReplaceCI("frmImport.clImportRights", "clImport.clImportRights")
                If value.ContainsCI("ucCodeMax.Language") Then value = value.ReplaceCI("ucCodeMax.Language", "mdScript.Language")
                mstrCode = value
            End Set
        End Property

        ''' <summary>
        ''' Loads content on the first call, or when forceReload is set, by querying the full row
        ''' for Identifier. This is how lazily built items get their text. Returns an empty string
        ''' instead of Nothing.
        ''' </summary>
        Public Function GetCode(DataBlock As clDataBlock, Optional forceReload As Boolean = False) As String
            If Not Filled OrElse forceReload Then
                FillContent(DataBlock.QueryRow(Identifier))
            End If
            Return mdTools.Coalesce(Code, String.Empty)
        End Function

        ''' <summary>
        ''' Uses the given row instead of querying. It has no reload option, so an item that is
        ''' already filled returns its cached Code even if oRow holds newer data.
        ''' </summary>
        Public Function GetCode(oRow As clRowData) As String
            If Not Filled Then
                FillContent(oRow)
            End If
            Return mdTools.Coalesce(Code, String.Empty)
        End Function


        ''' <summary>
        ''' Plain field list that FillContent fills only for UsedFields items. It stays Nothing for
        ''' all other items.
        ''' </summary>
        Private moList As List(Of String)


        ''' <summary>
        ''' Performs the same load as GetCode, then returns moList. For items that are not
        ''' UsedFields items the result is Nothing.
        ''' </summary>
        Public Function GetList(DataBlock As clDataBlock, Optional forceReload As Boolean = False) As List(Of String)
            If Not Filled OrElse forceReload Then
                FillContent(DataBlock.QueryRow(Identifier))
            End If
            Return moList
        End Function

        ''' <summary>
        ''' Language or format key such as "VB.NET", "Java", "XML", "SQL" or cstrTypeUsedFields.
        ''' FillContent decides what to extract from it and may replace it with the detected
        ''' language.
        ''' </summary>
        Public Property CodeType As String

        <mdColumnStyle.NoColumn>
        Public Property [Imports] As New List(Of clCode)
        ''' <summary>
        ''' Class name derived from the record key, compared and applied by
        ''' ChangeClassNameToDefault.
        ''' </summary>
        Public Function GetDefaultClassName() As String
            Return mdTools.BeautifyName(Identifier.Key)
        End Function

        ''' <summary>
        ''' Set by FillContent from the first class declaration found in VB.NET or Java code. Stays
        ''' Nothing for other languages or when nothing matches.
        ''' </summary>
        Public ClassName As String
        ''' <summary>
        ''' True once content has been loaded or supplied. GetCode and GetList query the record only
        ''' while it is False.
        ''' </summary>
        Public Filled As Boolean = False

        Public Sub New()
        End Sub

        ''' <summary>
        ''' When no field ID is given, it is derived from the row's table for tables with a single
        ''' code field. Other tables, such as 90, keep an empty field ID. Filled starts True only
        ''' when non-empty code is passed in.
        ''' </summary>
        Public Sub New(strFieldID As String, strName As String, strCode As String, strType As String, oRow As clRowData)
            Me.FieldID = strFieldID
            If oRow IsNot Nothing AndAlso String.IsNullOrEmpty(Me.FieldID) Then
                Select Case oRow.TableID
                    Case "91"
                        Me.FieldID = "91001"
                    Case "93"
                        Me.FieldID = "93001"
                    Case "62"
                        Me.FieldID = "62001"
                    Case "9H"
                        Me.FieldID = "9H801"
                    Case "33"
                        Me.FieldID = "33001"
                    Case "59"
                        Me.FieldID = "59800"
                End Select
            End If
            Me.Name = strName
            If IsNotEmpty(strType) Then
                Me.CodeType = strType
            End If
            Me.Code = strCode
            ' An empty string counts as not filled, so items created with "" still load their
            ' content later.
            Me.Filled = Not String.IsNullOrEmpty(strCode)
            If oRow IsNot Nothing Then
                Identifier = oRow.Identifier.Clone
            End If

            ' When the row already carries this field's column, content is filled at once and
            ' replaces any code passed in. Table 90 fields are skipped here and load on demand.
            If oRow IsNot Nothing AndAlso oRow.Fields.Contains(mdGlobals.FieldMap(Me.FieldID)) AndAlso Not Me.FieldID.StartsWith("90") Then
                FillContent(oRow)
            End If
        End Sub
        ''' <summary>
        ''' Builds a VB.NET item named after the row; the main constructor then derives the field ID
        ''' from the row's table.
        ''' </summary>
        Public Sub New(oRow As clRowData)
            Me.New(Nothing, GetName(oRow), Nothing, "VB.NET", oRow)
        End Sub
        ''' <summary>
        ''' Decides, per field, how many items a row yields and how they are named. The name starts
        ''' with strPrefix (table ID, underscore, beautified key); report fields add "_" and the
        ''' beautified 90001 value, then a suffix. Apart from existing form code for 91001, items
        ''' are built without text. Their content comes from FillContent, either in the constructor
        ''' when the row holds the column or later on demand.
        ''' </summary>
        Friend Shared Function Factory(oRow As clRowData, FieldID As String, Optional ByVal bIncludeHiddenItems As Boolean = False) As IEnumerable(Of clCode)
            Dim liCodeItems As New List(Of clCode)
            Dim strPrefix = oRow.Table.TableID & "_" & mdTools.BeautifyName(oRow.Key)

            Select Case FieldID
                Case "90800" '.XML
                    ' The report type read from 90801 decides which items this row gets.
                    Dim enRT As enReportType = oRow.FieldData("90801").Value
                    Select Case enRT
                        Case enReportType.enRT_MetaReport
                            ' A script item is added only when 90821 is empty. Its type and suffix
                            ' come from the 90800 text when that column was fetched; otherwise
                            ' they default to VB.NET and ".vb".
                            If String.IsNullOrWhiteSpace(oRow.FieldData("90821").ValueStringNullable) Then
                                Dim oSuffix = GetSuffixFromCode(oRow, FieldID)
                                liCodeItems.Add(New clCode(FieldID, strPrefix & "_" & mdTools.BeautifyName(oRow.FieldData("90001").ValueString) & oSuffix.Suffix, Nothing, oSuffix.CodeType, oRow))
                            End If
                            ' The definition itself always appears as an XML item with the same
                            ' base name.
                            liCodeItems.Add(New clCode(FieldID, strPrefix & "_" & mdTools.BeautifyName(oRow.FieldData("90001").ValueString) & ".xml", Nothing, "XML", oRow))
                        Case enReportType.enRT_ActiveReports
                            If String.IsNullOrWhiteSpace(oRow.FieldData("90821").ValueStringNullable) Then
                                Dim oSuffix = GetSuffixFromCode(oRow, FieldID)
                                liCodeItems.Add(New clCode(FieldID, strPrefix & "_" & mdTools.BeautifyName(oRow.FieldData("90001").ValueString) & oSuffix.Suffix, Nothing, oSuffix.CodeType, oRow))
                            End If
                            liCodeItems.Add(New clCode(FieldID, strPrefix & "_" & mdTools.BeautifyName(oRow.FieldData("90001").ValueString) & ".rpx", Nothing, "XML", oRow))
                            ' Hidden UsedFields items share the base name with a ".UsedFields"
                            ' ending and are added only when bIncludeHiddenItems is set.
                            If bIncludeHiddenItems Then liCodeItems.Add(New clCode(FieldID, strPrefix & "_" & mdTools.BeautifyName(oRow.FieldData("90001").ValueString) & ".UsedFields", Nothing, cstrTypeUsedFields, oRow))
                        ' Word reports get an XML item but no script item.
                        Case enReportType.enRT_Word
                            liCodeItems.Add(New clCode(FieldID, strPrefix & "_" & mdTools.BeautifyName(oRow.FieldData("90001").ValueString) & ".xml", Nothing, "XML", oRow))
                            If bIncludeHiddenItems Then liCodeItems.Add(New clCode(FieldID, strPrefix & "_" & mdTools.BeautifyName(oRow.FieldData("90001").ValueString) & ".UsedFields", Nothing, cstrTypeUsedFields, oRow))
                        Case enReportType.enRT_Query
                            liCodeItems.Add(New clCode(FieldID, strPrefix & "_" & mdTools.BeautifyName(oRow.FieldData("90001").ValueString) & ".xml", Nothing, "XML", oRow))
                            If bIncludeHiddenItems Then liCodeItems.Add(New clCode(FieldID, strPrefix & "_" & mdTools.BeautifyName(oRow.FieldData("90001").ValueString) & ".UsedFields", Nothing, cstrTypeUsedFields, oRow))
                        Case enReportType.enRT_HTMLMerge
                            liCodeItems.Add(New clCode(FieldID, strPrefix & "_" & mdTools.BeautifyName(oRow.FieldData("90001").ValueString) & ".html", Nothing, "HTML", oRow))
                            If bIncludeHiddenItems Then liCodeItems.Add(New clCode(FieldID, strPrefix & "_" & mdTools.BeautifyName(oRow.FieldData("90001").ValueString) & ".UsedFields", Nothing, cstrTypeUsedFields, oRow))
                    End Select
                Case "90003"
                    'Sollte gleich dem 90800 sein!
                    If String.IsNullOrWhiteSpace(oRow.FieldData("90821").ValueStringNullable) = False Then
                        Dim oSuffix = GetSuffixFromCode(oRow, FieldID)
                        liCodeItems.Add(New clCode(FieldID, strPrefix & "_" & mdTools.BeautifyName(oRow.FieldData("90001").ValueString) & oSuffix.Suffix, Nothing, oSuffix.CodeType, oRow))
                    End If
                Case "90821"
                    ' One SQL item per row, named after 90001.
                    liCodeItems.Add(New clCode(FieldID, strPrefix & "_" & mdTools.BeautifyName(oRow.FieldData("90001").ValueString) & ".sql", Nothing, "SQL", oRow))
                Case "9E805"
                    ' The name comes from 9E800; the query already excluded rows with empty SQL.
                    liCodeItems.Add(New clCode(FieldID, strPrefix & "_" & mdTools.BeautifyName(oRow.FieldData("9E800").ValueString) & ".sql", Nothing, "SQL", oRow))
                Case "A2813"
                    ' The name comes from A2814; the query already excluded rows with empty SQL.
                    liCodeItems.Add(New clCode(FieldID, strPrefix & "_" & mdTools.BeautifyName(oRow.FieldData("A2814").ValueString) & ".sql", Nothing, "SQL", oRow))
                Case "91001" 'Statt den Transaktions-Skripte Suffixen sind die Skripte in der eDoc daten mit Prefix Codeart gespeichert
                    Dim dicCodes As New Dictionary(Of String, String) 'CodeType, Code zu je 1 Modul
                    Try
                        If oRow.ContainsField("91001") Then
                            'Hier die Formulare durchsuchen
                            Dim strContent = oRow.FieldData("91001").ValueString
                            ' Only content starting with "<?xml" is searched. Each <code> child of
                            ' the <xml> root is decoded and trimmed, and empty results are
                            ' skipped. Its type comes from the "type" attribute or, if that
                            ' attribute is missing, from GetLanguageByCode.
                            If strContent.StartsWith("<?xml") Then 'CustomsForm Block
                                Dim xmlDoc = XDocument.Parse(strContent)
                                For Each ele In xmlDoc.<xml>.<code>
                                    Dim strCode = Trim(mdDeEncode.Decode(ele?.Value))
                                    If IsEmpty(strCode) Then Continue For
                                    Dim xa = ele.Attributes("type").FirstOrDefault
                                    Dim strCodeType = If(xa IsNot Nothing, xa.Value, GetLanguageByCode(strCode))
                                    ' A later element of the same type overwrites an earlier one,
                                    ' so dicCodes holds at most one code per type.
                                    dicCodes(strCodeType) = strCode
                                Next
                            End If
                        End If
                    Catch ex As Exception
                        ' Parse or decode errors are swallowed, and dicCodes keeps whatever was
                        ' collected before the error. The items below are still built.
                        mdLogger.SilentlyIgnoreException(ex)
                    End Try

                    'Collect Formulare ->
                    Dim intFormType = oRow.FieldData("91802").ValueIntegerNullable.GetValueOrDefault(-1)
                    ' The form type comes from 91802, or -1 when missing. Types 6, 8, 9, 10 and 11
                    ' yield a single JSX item and type 7 a single JSON item. All other types,
                    ' including -1, fall through to the allowed code types.
                    If intFormType.IsAnyOf(6, 8, 9, 10, 11) Then
                        liCodeItems.Add(New clCode(FieldID, strPrefix & ".jsx", Nothing, "JSX", oRow))
                    ElseIf intFormType.IsAnyOf(7) Then
                        liCodeItems.Add(New clCode(FieldID, strPrefix & ".json", Nothing, "JSON", oRow))
                    Else
                        'Cover "old" implementation too
                        For Each truple In clCustomForm.GetAllowedCodeTypes(intFormType)
                            If dicCodes.ContainsKey(truple) Then
                                'Wenn es schon Code gibt
                                Dim oSuffix = GetSuffixFromCode(dicCodes(truple), truple)
                                liCodeItems.Add(New clCode(FieldID, strPrefix & oSuffix.Suffix, dicCodes(truple), oSuffix.CodeType, oRow))
                            Else
                                ' With empty code, the suffix follows the allowed type itself. For
                                ' example, "C#" gives ".cs", and a type without a suffix mapping
                                ' gives none.
                                Dim oSuffix = GetSuffixFromCode("", truple)
                                liCodeItems.Add(New clCode(FieldID, strPrefix & oSuffix.Suffix, "", oSuffix.CodeType, oRow))
                            End If
                        Next
                        ' These forms also get an XML item for their layout.
                        liCodeItems.Add(New clCode(FieldID, strPrefix & ".xml", Nothing, "XML", oRow))
                    End If

                Case "9H801"
                    Dim oSuffix = GetSuffixFromCode(oRow, FieldID, "Java")
                    ' Uses only the first three characters of the prefix (table ID and underscore)
                    ' plus the beautified 9H800 value, so the record key is not part of the name.
                    ' The type defaults to Java, giving names such as "9H_Test.java".
                    liCodeItems.Add(New clCode(FieldID, strPrefix.Substring(0, 3) & mdTools.BeautifyName(oRow.FieldData("9H800").ValueString) & oSuffix.Suffix, Nothing, oSuffix.CodeType, oRow))
                Case Else

                    ' 62001 takes its language from the code. The other fields that reach this
                    ' branch (33001, 59800 and 93001) always become VB.NET items.
                    If FieldID = "62001" Then
                        Dim oSuffix = GetSuffixFromCode(oRow, FieldID)
                        liCodeItems.Add(New clCode(FieldID, strPrefix & oSuffix.Suffix, Nothing, oSuffix.CodeType, oRow))
                    Else
                        liCodeItems.Add(New clCode(FieldID, strPrefix & ".vb", Nothing, "VB.NET", oRow))
                    End If

            End Select

            Return liCodeItems
        End Function

        ''' <summary>
        ''' Splits the module name at its dots: the first part becomes the module name, and the
        ''' second part selects the code type and the starter text for a new module. For example,
        ''' "9H_Test.cs" gives ("9H_Test", "C#", "//C#"). Names that are empty or shorter than five
        ''' characters return empty type and starter text. Without a dot, or with an unknown
        ''' extension, the result is VB.NET with "'VB.NET" as starter.
        ''' </summary>
        Private Shared Function GetCodeInformationFromModulName(strModuleName As String) As Tuple(Of String, String, String)
            Dim CodeType As String = "VB.NET"
            Dim DefaultCode As String = "'VB.NET"
            If String.IsNullOrEmpty(strModuleName) OrElse Len(strModuleName) < 5 Then Return New Tuple(Of String, String, String)(strModuleName, String.Empty, String.Empty)

            If strModuleName.Contains(".") Then
                CodeType = strModuleName.Split("."c)(1)
                strModuleName = strModuleName.Split("."c)(0)
                Select Case CodeType
                    Case "java"
                        CodeType = "Java"
                        DefaultCode = "//java"
                    Case "cs"
                        CodeType = "C#"
                        DefaultCode = "//C#"
                    Case "vb"
                        CodeType = "VB.NET"
                        DefaultCode = "'VB.NET"
                    Case "sql"
                        CodeType = "SQL"
                        DefaultCode = "SELECT "
                    Case "xml"
                        CodeType = "XML"
                        ' The XML starter is a declaration with Windows-1252 encoding and an empty
                        ' <xml> root.
                        DefaultCode = "<?xml version=""1.0"" encoding=""Windows-1252""?>" & vbCrLf &
                            "<xml>" & vbCrLf &
                            "</xml>"
                    Case Else
                        CodeType = "VB.NET"
                End Select
            End If

            Return New Tuple(Of String, String, String)(strModuleName, CodeType, DefaultCode)
        End Function

        ''' <summary>
        ''' Returns only the code type part, such as "Java" for "9H_Test.java".
        ''' </summary>
        Public Shared Function GetCodeTypeFromModulName(strModuleName As String) As String
            Return GetCodeInformationFromModulName(strModuleName).Item2
        End Function

        ''' <summary>
        ''' Returns only the starter text part, such as "SELECT " for an ".sql" name.
        ''' </summary>
        Public Shared Function GetDefaultCodeFromModulName(strModuleName As String) As String
            Return GetCodeInformationFromModulName(strModuleName).Item3
        End Function

        ''' <summary>
        ''' Creates a new record from a module name. The first two characters select the table,
        ''' which must be in TableMap and own a saveable field; otherwise the result is Nothing.
        ''' Table 9H creates a web script: C# gets a free numeric key locally, and any other type
        ''' becomes Java registered through the cloud script service. Every other table creates a
        ''' VB.NET record keyed by the name. The row is added as prepared-for-adding, and the
        ''' returned item is already filled.
        ''' </summary>
        Friend Shared Function Factory(strModuleName As String, oDataBlock As clDataBlock, Optional ByVal bIncludeHiddenItems As Boolean = False) As clCode
            Dim oCC As New clCode
            Dim strTableID = mdToolsPrivate.Left(strModuleName, 2)
            If Not mdGlobals.TableMap.ContainsKey(strTableID) Then Return Nothing
            Dim oTM As mdFieldmap.TableMap.Entry = mdGlobals.TableMap(strTableID)

            ' Keeps the last saveable field whose ID starts with the table ID. For table "90" both
            ' 90003 and 90821 match, and 90821 wins.
            For Each strFieldID In GetFields(True)
                If strFieldID.StartsWith(strTableID) Then
                    oCC.FieldID = strFieldID
                End If
            Next

            ' A table without a saveable code field returns Nothing.
            If String.IsNullOrEmpty(oCC.FieldID) Then Return Nothing
            Dim Info = GetCodeInformationFromModulName(strModuleName)
            strModuleName = Info.Item1
            Dim CodeType As String = Info.Item2
            ' Drops the table ID and separator, so "9H_Test" gives "Test". For tables other than
            ' 9H this is also the record key.
            Dim strName = strModuleName.Substring(3)
            Dim strFilename As String
            Dim oRow As clRowData = Nothing
            If strTableID = "9H" Then 'Und Addin
                Try
                    ' Creation is refused with an error when the configured middleware address
                    ' matches either pattern.
                    If Regex.Match(mdGlobals.Settings.DBProps.WebServerAddressMiddleware.StringValue, "https:\/\/www\d\.demovendor\.example").Success OrElse Regex.Match(mdGlobals.Settings.DBProps.WebServerAddressMiddleware.StringValue, "https:\/\/mw\d\.demovendor\.example").Success Then
                        mdTools.ShowError(mdGlobals._TF("Auf dem Webserver mimevel{0} kann kein neues Webscript angelegt werden", mdGlobals.Settings.DBProps.WebServerAddressMiddleware.StringValue.Substring(11, 1)))
                        Return Nothing
                    End If
                    Dim strUserPrefixNormal = ""
                    Dim strCode As String
                    ' Any type other than C# is treated as Java, so "Test.vb", or a name without
                    ' an extension, creates a Java script.
                    If CodeType <> "C#" Then CodeType = "Java"
                    oCC.CodeType = CodeType
                    Dim intOGO As Integer
                    If CodeType = "C#" Then
                        strCode = Info.Item3
                        'Neuer Modus zum Anlegen der Scripte
                        'Hierbei wird die nächste Berichtsnummer aus kunde_basedefault verwendet
                        Dim oSql As New clSQLQueryNew(xtbl.WS.Table)
                        ' Starts from the highest 9H000 for this database UID plus one, but never
                        ' below 200. For example, a maximum of 57 gives 200 and a maximum of 250
                        ' gives 251.
                        oSql.Fields.Add(New clSQLQueryNew.clGroupFunctionField("9H000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMMax))
                        oSql.Where.AddSimplePart("9H999", mdGlobals.Settings.DBProps.UID.StringValue)
                        Dim int = Max(200, oDataBlock.GetDataEngine.GetIntFromQuery(oSql, Nothing) + 1)
                        Dim ri = New clRowIdentifier(int.ToString, oTM.DefaultOwner, oTM)
                        Dim blnFound = False
                        ' Checks the candidate and up to ten following numbers, 11 in total. If
                        ' all are taken, an error is shown and Nothing is returned.
                        For i = 0 To 10
                            blnFound = Not oDataBlock.GetDataEngine.CheckIDExists(ri)
                            If blnFound Then Exit For
                            int += 1
                            ri = New clRowIdentifier(int.ToString, oTM.DefaultOwner, oTM) 'noch mal testen
                        Next
                        If blnFound = False Then
                            mdTools.ShowError(mdGlobals._TF("Es konnte keine eindeutige ID für das Skript {0} ermittelt werden. Bitte wenden Sie sich an den mimevel Support.", strName))
                            Return Nothing
                        End If
                        strFilename = strTableID & "_" & strName & ".cs"
                        oCC.Identifier = ri
                        intOGO = mdTypes.MakeInt(ri.Key)
                    Else
                        ' Java script names get the settings UID and an underscore as prefix
                        ' unless they already start with it. The package name uses the UID with
                        ' hyphens replaced by underscores.
                        strUserPrefixNormal = mdGlobals.Settings.UID & "_"
                        If strName.StartsWith(strUserPrefixNormal) = False Then strName = strUserPrefixNormal & strName
                        Dim strPakage = $"xstackdb_{mdGlobals.Settings.UID.Replace("-", "_")}"
                        ' Starter Java source. The class name contains the placeholder
                        ' $(ScriptId), which is replaced once the service returns the new id.
                        strCode = $"/*J*/package {strPakage};" & vbCrLf &
                            "/*pure-java*/" & vbCrLf &
                            vbCrLf &
                            "import com.mimevel.lib.Util;" & vbCrLf &
                            "import com.mimevel.lib.sql.SafeConnection;" & vbCrLf &
                            $"/*J*/public class Script_{strName}_$(ScriptId) extends scripttest.BaseScript" & vbCrLf &
                            "/*J*/{" & vbCrLf &
                            vbTab & vbTab & "public Object run(Object arg1)" & vbCrLf &
                            vbTab & vbTab & "{" & vbCrLf &
                            vbTab & vbTab & vbTab & "return null;" & vbCrLf &
                            vbTab & vbTab & "}" & vbCrLf &
                            "/*J*/}" & vbCrLf &
                            vbCrLf &
                            "/*S*/// return run(param1);" & vbCrLf
                        ' Registers the script with the cloud service, which returns the new id.
                        ' The path carries the name plus the Windows domain and user name, joined
                        ' by an encoded slash.
                        Dim oPost As New JObject(New JProperty("script", strCode), New JProperty("uid", mdGlobals.Settings.DBProps.UID.StringValue), New JProperty("codeType", oCC.CodeType), New JProperty("description", strName))
                        'Neuer Modus zum Anlegen der Scripte
                        'Hierbei wird der Script Service auf der Cloud genutzt
                        intOGO = mdEService.CallEServiceApi(Of Integer)("admin/sql/addScript/" & strName & "/" & Environment.UserDomainName & "%2F" & Environment.UserName, oPost, "id")
                        ' The id is formatted with at least three digits (7 gives "007") and is
                        ' used in both the file name and the class name.
                        strFilename = strTableID & "_Script_" & strName & "_" & intOGO.ToString("000") & ".java"
                        strCode = strCode.Replace("$(ScriptId)", intOGO.ToString("000"))
                        oCC.Identifier = New clRowIdentifier(intOGO.ToString, oTM.DefaultOwner, oTM)
                    End If
                    oCC.Code = strCode
                    ' Fills the new row. 9H800 gets the full name, 9H802 the name without the UID
                    ' prefix, 9H801 the code and 9H806 the type. Three flag fields are set True.
                    oRow = New clRowData(oCC.Identifier)
                    oRow.SetFieldData("9H800", strName)
                    oRow.SetFieldData("9H801", oCC.Code)
                    oRow.SetFieldData("9H805", True)
                    oRow.SetFieldData("9H804", True)
                    oRow.SetFieldData("9H803", True)
                    oRow.SetFieldData("9H802", If(String.IsNullOrEmpty(strUserPrefixNormal), strName, strName.Replace(strUserPrefixNormal, "")))
                    oRow.SetFieldData("9H806", oCC.CodeType)
                    If CodeType = "Java" Then
                        ' For Java, reads back this database's script list and takes the "changed"
                        ' time of the new id.
                        Dim dt = mdEService.CallEServiceApi(Of JArray)("admin/sql/getScripts/" & mdGlobals.Settings.DBProps.UID.StringValue, Nothing, "rows").Where(Function(x) x.Value(Of Integer)("id") = intOGO).Select(Function(x) x.Value(Of Date)("changed")).FirstOrDefault
                        ' Only a value later than the default Date is written, so when no matching
                        ' script is found 9H901 stays unset.
                        If dt > Nothing Then
                            oRow.SetFieldData("9H901", dt) 'Datum der letzten Modifikation
                        End If
                    End If
                Catch ex As Exception
                    ' Any failure while creating a web script, including the service calls, shows
                    ' a general error and returns Nothing.
                    mdTools.ShowError(mdGlobals._T("Das Webscript konnte nicht angelegt werden"))
                    Return Nothing
                End Try
            Else
                ' Other tables use the name as key and the table's default owner, and set no code.
                oCC.Identifier = New clRowIdentifier(strName, oTM.DefaultOwner, oTM)
                oRow = New clRowData(oCC.Identifier)
                oCC.CodeType = "VB.NET"
                strFilename = strTableID & "_" & strName & ".vb"
            End If
            ' The row is marked for adding before it is handed to the data engine.
            oRow.Status = clRowData.enRowStatus.enPreparedForAdding
            clDataEngine.AddNewData(oDataBlock, oRow)
            oCC.Name = strFilename
            ' Marked filled so that GetCode returns the code set here, or an empty string, without
            ' querying the row.
            oCC.Filled = True

            Return oCC
        End Function

        Public Function GetModuleMethods(DataBlock As clDataBlock) As String()
            ' Gets a script object for the current Code. Code is used as it stands, so lazily
            ' built items need GetCode first.
            Dim Script = mdGlobals.ScriptManager.GetScript(DataBlock, Code, "clCode.GetModuleMethods", Nothing)
            If Script IsNot Nothing Then
                ' Returns only public methods without parameters that are declared on the compiled
                ' type itself, so inherited methods are excluded. Returns an empty array when no
                ' script comes back.
                Return Script.Methods.Where(Function(x) x.Value.IsPublic AndAlso x.Value.GetParameters.Length = 0 AndAlso x.Value.DeclaringType Is Script.CompiledType).Select(Function(x) x.Key).ToArray
            End If
            Return {}
        End Function

        ''' <summary>
        ''' Turns the row's stored value for FieldID into editable text according to the field,
        ''' report type and CodeType. It then re-detects CodeType from the text and, for VB.NET and
        ''' Java, extracts ClassName. Filled is set first, so it stays True even when a branch below
        ''' leaves early after an exception.
        ''' </summary>
        Public Sub FillContent(oRow As clRowData)
            Filled = True
            Select Case Me.FieldID
                Case "90800"
                    Dim enRT As enReportType = oRow.FieldData("90801").Value
                    Select Case enRT
                        Case enReportType.enRT_MetaReport
                            ' For MetaReports, XML items get the saved definition and other items
                            ' the script held in it. An empty value leaves Code unchanged.
                            Dim oMRDef As New clMetaReport.clMetaReportDefinitions
                            Dim strXML = oRow.FieldData(Me.FieldID).ValueStringNullable
                            If String.IsNullOrEmpty(strXML) = False Then
                                oMRDef.Load(strXML)
                                If CodeType = "XML" Then
                                    Code = oMRDef.Save
                                Else
                                    Code = oMRDef.Script
                                End If
                            End If

                        Case enReportType.enRT_Word
                            Try
                                Dim oWordHandler = New clWordFileHandler
                                ' The Word document comes from the 90818 bytes when present,
                                ' otherwise from 90800. The file path in 90002 is used only when
                                ' both are empty.
                                If oRow.FieldData("90800").Value Is Nothing AndAlso oRow.FieldData("90818").Value Is Nothing Then
                                    Dim strPath = oRow.FieldData("90002").ValueString
                                    oWordHandler.FileOpen(strPath)
                                Else
                                    If oRow.FieldData("90818").Value IsNot Nothing Then
                                        oWordHandler.DocumentBlob = New clBLOB(CType(oRow.FieldData("90818").Value, Byte()))
                                    Else
                                        oWordHandler.DocumentBlob = New clBLOB(oRow.FieldData("90800").ValueString)
                                    End If
                                End If
                                If CodeType = "XML" Then
                                    Code = oWordHandler.GetDocxXmlPart
                                ElseIf CodeType = cstrTypeUsedFields Then
                                    ' UsedFields items get the formulas in moList and an XML list
                                    ' of name/formula pairs in Code.
                                    moList = oWordHandler.GetFields.Select(Function(x) x.Formula).ToList
                                    Code = (<?xml version="1.0" encoding="utf-8"?>
                                            <xml>
                                                <%= From Element In oWordHandler.GetFields
                                                    Select <field name=<%= Element.Name %> formula=<%= Element.Formula %>/> %>
                                            </xml>).ToString
                                End If
                                oWordHandler.Dispose()
                            Catch ex As Exception
                                ' An exception in this branch leaves FillContent without setting
                                ' Code and without running the language detection below.
                                Exit Sub
                            End Try
                        Case enReportType.enRT_ActiveReports
                            Try
                                Dim blob = New clBLOB
                                ' The stored value is a hex string, which the blob turns into a
                                ' stream for XmlDocument.
                                blob.HexString = oRow.FieldData(Me.FieldID).ValueStringNullable
                                Dim oXMLDocument = New Xml.XmlDocument
                                oXMLDocument.Load(blob.Stream)
                                For Each oControlNode As Xml.XmlElement In oXMLDocument.DocumentElement.GetElementsByTagName("Control")
                                    ' Image controls whose inner XML is longer than 50000
                                    ' characters have their content removed. A note is appended to
                                    ' their Description, or set as a new Description, which keeps
                                    ' the exported XML small.
                                    If oControlNode.HasAttribute("Type") AndAlso oControlNode.GetAttribute("Type").ToLower.Equals("ar.image") AndAlso oControlNode.InnerXml.Length > 50000 Then
                                        oControlNode.InnerXml = String.Empty
                                        If oControlNode.HasAttribute("Description") Then
                                            oControlNode.Attributes("Description").Value &= "; Bild entfernt im Export"
                                        Else
                                            Dim Attribut = oXMLDocument.CreateAttribute("Description")
                                            Attribut.Value = "Bild entfernt im Export"
                                            oControlNode.Attributes.Append(Attribut)
                                        End If
                                    End If
                                Next
                                If CodeType = "XML" Then
                                    Code = mdTools.BeautifyXML(oXMLDocument.OuterXml)
                                ElseIf CodeType = cstrTypeUsedFields Then
                                    ' For ActiveReports each field entry serves as both name and
                                    ' formula.
                                    moList = clActiveReport.GetFields(oXMLDocument)
                                    Code = (<?xml version="1.0" encoding="utf-8"?>
                                            <xml>
                                                <%= From Element In moList
                                                    Select <field name=<%= Element %> formula=<%= Element %>/> %>
                                            </xml>).ToString
                                Else 'Hier liegt am meisten Last.
                                    ' Script items build a code-only report from the row and
                                    ' extract its event code. The report object is disposed right
                                    ' after.
                                    Dim oRE = New clCodeOnlyActiveReport(Nothing, oRow, Nothing, Nothing, True, Nothing)
                                    Code = clReportEventHandler.GetReportCode(oRE, False)
                                    oRE.Dispose()
                                End If
                                oXMLDocument = Nothing
                                blob = Nothing
                            Catch ex As Exception
                                Exit Sub
                            End Try

                        Case enReportType.enRT_Query
                            ' Query reports hold their text directly in the column.
                            Code = oRow.FieldData(Me.FieldID).ValueStringNullable
                        Case enReportType.enRT_HTMLMerge
                            Dim oBlob = New clBLOB
                            oBlob.HexString = oRow.FieldData(Me.FieldID).ValueStringNullable
                            ' HTMLMerge content is decoded from the hex blob as UTF-8, and an
                            ' empty blob gives an empty string. UsedFields items then replace the
                            ' HTML with the field list.
                            If oBlob.BinaryData IsNot Nothing Then
                                Code = Text.Encoding.UTF8.GetString(oBlob.BinaryData)
                                If CodeType = cstrTypeUsedFields Then
                                    moList = clHTMLReport.GetFields(Code).ToList
                                    Code = (<?xml version="1.0" encoding="utf-8"?>
                                            <xml>
                                                <%= From Element In moList
                                                    Select <field name=<%= Element %> formula=<%= Element %>/> %>
                                            </xml>).ToString
                                End If
                            Else
                                Code = ""
                            End If

                    End Select
                Case "91001"
                    Dim oCustomForm = New clCustomForm
                    Dim strXML = oRow.FieldData(Me.FieldID).ValueStringNullable

                    ' When present, the form type overrides CodeType: 6, 8, 9, 10 and 11 give JSX,
                    ' and 7 gives JSON.
                    If oRow.ContainsField("91802") Then
                        Dim intFormType = oRow.FieldData("91802").ValueIntegerNullable.GetValueOrDefault(-1)
                        If intFormType.IsAnyOf(6, 8, 9, 10, 11) Then
                            CodeType = "JSX"
                        ElseIf intFormType.IsAnyOf(7) Then
                            CodeType = "JSON"
                        End If
                    End If

                    ' XML form content goes through clCustomForm: XML items get the layout and
                    ' other items the code of their type. Non-XML content is used as it is only
                    ' for JSX and JSON; otherwise Code stays unchanged.
                    If strXML IsNot Nothing AndAlso strXML.StartsWith("<?xml") Then
                        oCustomForm.Xml = strXML
                        If CodeType = "XML" Then
                            Code = oCustomForm.LayoutXml
                        Else
                            Code = oCustomForm.GetCode(CodeType)
                        End If
                    ElseIf CodeType = "JSX" OrElse CodeType = "JSON" Then
                        Code = strXML
                    End If
                Case "9E805", "A2813"
                    Code = oRow.FieldData(Me.FieldID).ValueStringNullable
                    CodeType = "SQL"
                    ' Returns early, so SQL items skip the language and class detection below.
                    Return
                Case Else
                    ' All remaining fields use the column value as text.
                    Code = oRow.FieldData(Me.FieldID).ValueStringNullable
            End Select
            If Not String.IsNullOrEmpty(Code) Then
                ' Markers in the text override CodeType; without a marker the current type is
                ' kept, so an XML item stays XML.
                CodeType = GetLanguageByCode(Code, CodeType)
                If CodeType = "VB.NET" Then
                    ' Captures the rest of the line after "public class", ignoring case, and trims
                    ' it. For example, "Public Class Invoice" gives "Invoice".
                    Dim Match = Regex.Match(Code, "public class (.+)", RegexOptions.IgnoreCase)
                    If Match.Success Then
                        ClassName = Match.Groups(1).Value.Trim
                        Return
                    End If
                ElseIf CodeType = "Java" Then
                    ' Java matching is case-sensitive and takes the first word after "class", up
                    ' to whitespace or "{". For example, "public class Script_A_007 extends" gives
                    ' "Script_A_007".
                    Dim Match = Regex.Match(Code, "\bclass ([^\s{]+)")
                    If Match.Success Then
                        ClassName = Match.Groups(1).Value.Trim
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Does nothing for items that are not saveable. Table 91 re-reads the row and merges
        ''' strCode into the stored form XML: as the layout for XML, JSX and JSON items, and as the
        ''' code of CodeType otherwise. It then encodes the XML and saves the row, showing any error
        ''' instead of throwing. Other tables write strCode straight into the field through the data
        ''' engine.
        ''' </summary>
        Public Sub Save(oDataBlock As clDataBlock, strCode As String)
            If Me.Saveable Then
                Select Case Me.Table
                    Case "91"
                        Try
                            Dim oRow = oDataBlock.QueryRow(Identifier)
                            Dim oCustomForm = New clCustomForm
                            oCustomForm.Xml = oRow.FieldData(FieldID).ValueStringNullable
                            oCustomForm.RowIdentifier = Identifier
                            If CodeType = "XML" OrElse CodeType = "JSX" OrElse CodeType = "JSON" Then
                                oCustomForm.LayoutXml = strCode
                            Else
                                oCustomForm.SetCode(CodeType, strCode)
                            End If
                            oRow.SetFieldData(Me.FieldID, mdDeEncode.EncodeEx(oCustomForm.Xml))
                            oRow.Save(oDataBlock)
                        Catch ex As Exception
                            mdTools.ShowError(ex)
                        End Try
                    Case Else
                        Dim oRow = oDataBlock.QueryRow(Identifier)
                        ' A new field object with just the ID and the new value is set on the
                        ' queried row before the update.
                        Dim oField = New clRowData.clFieldData(Me.FieldID, Nothing)
                        oField.Value = strCode
                        oRow.SetFieldData(oField)
                        clDataEngine.UpdateData(oDataBlock, oRow)
                End Select
                ' Keeps the cached text in step with what was written, so later GetCode calls
                ' return it without reloading.
                Code = strCode
            End If
        End Sub

        Public Sub Delete(oDataBlock As clDataBlock)
            If Me.Saveable Then
                ' Removes the record for Identifier through clDataEngine.DeleteDataRecursive, only
                ' for saveable items. The item stays in this list.
                clDataEngine.DeleteDataRecursive(oDataBlock, Identifier)
            End If
        End Sub
        ''' <summary>
        ''' Changes the Cleanup Flag
        ''' </summary>
        ''' <param name="oDataBlock">Datablock to query for current cleanup flag</param>
        ''' <returns>True if the cleanup mode changed</returns>
        Public Function SetDefault(oDataBlock As clDataBlock) As Boolean
            Dim blnChanged = False
            ' Only 91001 has a default. The default form for the record key is encoded into the
            ' row and its raw XML becomes Code; the row is changed but not saved here. The other
            ' listed fields call YetToImplement, and unlisted fields return False.
            Select Case Me.FieldID
                Case "33001"
                    mdTools.YetToImplement()
                Case "59800"
                    mdTools.YetToImplement()
                Case "62001"
                    mdTools.YetToImplement()
                Case "91001"
                    ' Without an identifier, or when no default form exists for the key, returns
                    ' False and leaves the row untouched.
                    If Identifier Is Nothing Then Return False
                    Dim strConent = mdCustomForm.GetDefaultForm(Identifier.Key)
                    If String.IsNullOrEmpty(strConent) Then Return False
                    Dim oRow = oDataBlock.QueryRow(Identifier)
                    Dim oCustomForm = New clCustomForm
                    oCustomForm.Xml = strConent
                    oRow.SetFieldData(Me.FieldID, mdDeEncode.EncodeEx(oCustomForm.Xml))
                    Me.Code = oCustomForm.Xml
                    blnChanged = True
                Case "93001"
                    mdTools.YetToImplement()
            End Select
            Return blnChanged
        End Function

        Public Sub ChangeClassNameToDefault(DataBlock As clDataBlock)
            ' For Java and VB.NET items whose ClassName differs from the key-derived default
            ' (ignoring case), replaces every occurrence of the old name in the code,
            ' case-insensitively, and saves the result. ClassName is set only by FillContent, so
            ' an unfilled item has none and nothing happens. C# and other types are left alone.
            If Language() = mdScriptEngine.enLanguage.Java Then
                If IsNotEmpty(ClassName) AndAlso Not ClassName.EqualsCI(GetDefaultClassName) Then
                    Dim NewCode As String = GetCode(DataBlock)
                    NewCode = Regex.Replace(NewCode, ClassName, GetDefaultClassName, RegexOptions.IgnoreCase)
                    Code = NewCode
                    Save(DataBlock, NewCode)
                End If
            ElseIf Language() = mdScriptEngine.enLanguage.VBNet Then
                If IsNotEmpty(ClassName) AndAlso Not ClassName.EqualsCI(GetDefaultClassName) Then
                    Dim NewCode As String = GetCode(DataBlock)
                    NewCode = Regex.Replace(NewCode, ClassName, GetDefaultClassName, RegexOptions.IgnoreCase)
                    Code = NewCode
                    Save(DataBlock, NewCode)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Follows the same table-ID, underscore and beautified-key pattern as strPrefix in
        ''' Factory.
        ''' </summary>
        Friend Shared Function GetName(ri As clRowIdentifier) As String
            Return ri.Table.TableID & "_" & mdTools.BeautifyName(ri.Key)
        End Function

        Friend Function Language() As mdScriptEngine.enLanguage
            ' Any type other than VB.NET and Java maps to CSharp, including XML, SQL and
            ' UsedFields items.
            Select Case CodeType
                Case "VB.NET"
                    Return mdScriptEngine.enLanguage.VBNet
                Case "Java"
                    Return mdScriptEngine.enLanguage.Java
                Case Else
                    Return mdScriptEngine.enLanguage.CSharp
            End Select
        End Function
    End Class

End Class

' Loads, generates and maintains the XML layouts stored as custom forms. GetCustomForm reads a
' form row from the data block, falls back to the row without suffix, and then to a built-in
' default, which it registers as a new row; GetDefaultForm takes built-in defaults from embedded
' resources or builds them from the table's field map. An eight-digit version element right after
' the first tag is read by one shared regex. That version drives UpdateCustomForms, which replaces
' stored forms older than the built-in default, and the renewed-form report, which lists modified
' forms whose stored copy predates the current default. The remaining functions walk parsed form
' XML recursively to collect translation keys, select-option sources, included forms, processes
' and used fields.
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.XPath
Imports eAgentur.mdTools
Imports eAgentur.mdTypes
Imports eAgentur.mdPublicEnums
Imports System.Reflection
Imports System.Globalization
Imports System.Xml.Linq
Imports mimevel.common.Exceptions

Public Module mdCustomForm

  ''' <summary>
  ''' Looks up by name alone: no forced default and no suffix, so a missing row is created from the
  ''' built-in default.
  ''' </summary>
  Public Function GetCustomForm(DataBlock As clDataBlock, strName As String) As clCustomForm.clCustomFormInfo
    Return GetCustomForm(DataBlock, strName, False, Nothing)
  End Function

  ''' <summary>
  ''' Lookup order is the row named strName &amp; "_" &amp; strAdditionalName, then the row named
  ''' strName, then GetDefaultForm. For "Adresse" with suffix "X" it tries "Adresse_X", then
  ''' "Adresse". Only if both are missing is the default XML returned and stored under "Adresse".
  ''' RealName receives the key of the row the XML belongs to.
  ''' </summary>
  Public Function GetCustomForm(DataBlock As clDataBlock, strName As String, bDefault As Boolean, strAdditionalName As String) As clCustomForm.clCustomFormInfo
    Dim Ergebnis As New clCustomForm.clCustomFormInfo(strName)

    With xtbl.CF.Table
      ' An empty or null name returns Nothing instead of an info object, so callers must check for
      ' Nothing.
      If String.IsNullOrEmpty(strName) Then Return Nothing

      ' Names starting with "auto" in any case, and forced defaults, never touch stored rows;
      ' their XML is produced anew on every call.
      If strName.StartsWithCI("auto") OrElse bDefault Then
        Ergebnis.RealName = strName
        Ergebnis.XML = GetDefaultForm(strName)
      Else
        Dim XML As String, RowIdentifier As clRowIdentifier, Row As clRowData
        ' Without an additional name the key is just strName, so this lookup and the fallback
        ' below query the same row.
        RowIdentifier = New clRowIdentifier(strName & IIf(String.IsNullOrEmpty(strAdditionalName), "", "_" & strAdditionalName), .DefaultOwner(), xtbl.CF.Table)
        Row = DataBlock.QueryRow(RowIdentifier, False)
        If Row.Status = clRowData.enRowStatus.enReady Then
          XML = Row.FieldData(FieldMap("91001"), Nothing).Text
          Ergebnis.RealName = RowIdentifier.Key
        Else
          ' Fallback to the row without suffix; RealName takes its key even when the built-in
          ' default is used in the end.
          Dim DefaultRowIdentifier As New clRowIdentifier(strName, .DefaultOwner(), xtbl.CF.Table)
          Dim DefaultRow As clRowData = DataBlock.QueryRow(DefaultRowIdentifier, False)
          Ergebnis.RealName = DefaultRowIdentifier.Key
          If DefaultRow.Status = clRowData.enRowStatus.enReady Then
            XML = DefaultRow.FieldData(FieldMap("91001"), Nothing).Text
          Else
            XML = GetDefaultForm(strName)
            'Neu anmelden
            RowIdentifier = DefaultRowIdentifier
            strAdditionalName = Nothing
          End If
          ' Rows are only added for the key without suffix; when a suffixed lookup falls back to
          ' an existing base row, nothing is written.
          If String.IsNullOrEmpty(strAdditionalName) Then
            Row = New clRowData(RowIdentifier)

            Row.Status = clRowData.enRowStatus.enPreparedForAdding
            ' The same XML goes into both 91001 and 91801, so later version comparisons start from
            ' identical copies; 91916 gets the parsed version number, or 0 without a version tag.
            Row.SetFieldDataFromUser(FieldMap("91001"), XML)
            Row.SetFieldDataFromUser(FieldMap("91801"), XML)
            Row.SetFieldData(New clRowData.clFieldData(FieldMap("91802"), clCustomForm.CustomFormTypeFromName(strName)))
            Row.SetFieldData(New clRowData.clFieldData(FieldMap("91916"), GetCustomFormVersion(XML)))
            ' The user ID joined with "newfromdefault" is passed along with the new row.
            clDataEngine.AddNewData(DataBlock, Row, User.UserID & ";" & "newfromdefault", Nothing)
          End If
        End If
        Ergebnis.XML = XML
      End If

      Return Ergebnis
    End With
  End Function

  ''' <summary>
  ''' The resource name is matched case-insensitively against "eagentur.&lt;name&gt;.xml", and its
  ''' content is returned as loaded. Without a match, auto names are generated from the table map,
  ''' while Web_ and Config_ names recurse to their own default resource; anything else recurses to
  ''' "Default".
  ''' </summary>
  Public Function GetDefaultForm(strName As String) As String
    Try
      Dim asm As Assembly = Assembly.GetExecutingAssembly()

      For Each strResname As String In asm.GetManifestResourceNames()
        If strResname.Equals("eagentur." & strName.ToLower() & ".xml", StringComparison.OrdinalIgnoreCase) Then
          ' PreserveWhitespace keeps the resource's spacing and line breaks in the returned
          ' OuterXml.
          Dim Doc As New XmlDocument With {.PreserveWhitespace = True}
#Disable Warning BC40000
          Doc.Load(asm.GetManifestResourceStream(strResname))
#Enable Warning BC40000
          Return Doc.OuterXml
        End If
      Next
      ' The last two characters of an auto name are the table ID, e.g. "autokopf05" →
      ' GetAutoKopf("05"). The "autokopf" test must come first because such names also start with
      ' "auto".
      If strName.StartsWith("autokopf", StringComparison.OrdinalIgnoreCase) Then
        Return GetAutoKopf(strName.Substring(strName.Length - 2, 2))
      ElseIf strName.StartsWith("auto", StringComparison.OrdinalIgnoreCase) Then
        Return GetAutoForm(strName.Substring(strName.Length - 2, 2))
      ElseIf strName.StartsWith("Web_", StringComparison.OrdinalIgnoreCase) Then
        Return GetDefaultForm("Web_Default")
      ElseIf strName.StartsWith("Config_") Then
        Return GetDefaultForm("Config_Default")
      Else
        Return GetDefaultForm("Default")
      End If
    Catch ex As Exception
      ShowError(New MimevelException(_TF("DefaultForm ist fehlerhaft {0}", strName), ex), Nothing, True)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Turns resource names back into form names. Example: "eagentur.Default.xml" has 20 characters,
  ''' and Substring(9, 7) gives "Default". The first nine characters (the length of "eagentur.") and
  ''' the trailing ".xml" are cut off. Names containing ".t21_" are left out, and the length check
  ''' keeps at least one character.
  ''' </summary>
  Public Function GetDefaultForms() As IEnumerable(Of String)
    Dim asm As Assembly = Assembly.GetExecutingAssembly()
    Dim Ergebnis As New List(Of String), strName As String

    For Each strResName As String In asm.GetManifestResourceNames()
      If strResName.ToLower().EndsWith(".xml") AndAlso strResName.Length > 13 AndAlso Not strResName.Contains(".t21_") Then
        strName = strResName.Substring(9, strResName.Length - 13)
        Ergebnis.Add(strName)
      End If
    Next
    Ergebnis.Sort()
    Return Ergebnis
  End Function

  Public Function GetAutoForm(strTableID As String) As String
    ' Keeps every field that is neither special nor calculated, plus the table's key field even
    ' when it is one of those; the Select is an identity projection.
    Dim Fields As IEnumerable(Of FieldMap.Entry) = TableMap(strTableID).Fields.Select(Function(oFld) oFld).Where(Function(oFld) (Not oFld.IsSpecialField AndAlso Not oFld.IsCalculatedField) OrElse oFld Is oFld.Table.KeyField)

    ' The version element carries today's date as yyyyMMdd and a creator attribute;
    ' XDocument.ToString omits the XDeclaration, so the returned text starts at <xml>.
    Dim x As New XDocument(New XDeclaration("1.0", "Windows-1252", Nothing),
                           <xml>
                               <version value=<%= Today.ToString("yyyyMMdd") %> creator="Auto"/>
                               <frame fit="true" Text="Allgemein">
                                 <%= From f As FieldMap.Entry In Fields
                                     Select <row field=<%= f.FieldId %>>
                                            </row>
                                 %>
                               </frame>
                             </xml>)

    Return x.ToString()
  End Function

  ''' <summary>
  ''' Header layout: an image using the table icon with ",48" appended, and two text boxes bound to
  ''' "&lt;ID&gt;000" and "&lt;ID&gt;800". For table "05" these are "05000" and "05800".
  ''' </summary>
  Public Function GetAutoKopf(strTableID As String) As String
    Dim x As New XDocument(New XDeclaration("1.0", "Windows-1252", Nothing),
                           <xml>
                               <version value=<%= Today.ToString("yyyyMMdd") %> creator="Auto"/>
                               <item Type="Image" Left="120" Top="0" Width="720" Height="720" Picture=<%= TableMap(strTableID).Icon & ",48" %>>
                               </item>
                               <item Type="TextBox" Left="960" Top="120" Width="2175" Height="330" BorderStyle="0">
                                 <font Name="Tahoma" Size="14.25"></font>
                                 <tag Type="get" Value=<%= strTableID & "000" %>></tag>
                               </item>
                               <item Type="TextBox" Left="3120" Top="120" Width="6150" Height="330" BorderStyle="0">
                                 <font Name="Tahoma" Size="14.25"></font>
                                 <tag Type="get" Value=<%= strTableID & "800" %>></tag>
                               </item>
                             </xml>)

    Return x.ToString()
  End Function

  ''' <summary>
  ''' One row element holding the label from GetAutoLabel followed by the control from
  ''' GetAutoControl.
  ''' </summary>
  Public Function GetAutoRow(oField As FieldMap.Entry) As XElement
    Return <row>
               <%= GetAutoLabel(oField) %>
               <%= GetAutoControl(oField) %>
             </row>
  End Function

  ''' <summary>
  ''' A label item whose desc tag carries the field ID; its position and size are fixed.
  ''' </summary>
  Public Function GetAutoLabel(oField As FieldMap.Entry) As XElement
    Return <item Type="Label" Left="90" Width="1365" Height="300">
               <tag Type="desc" Value=<%= oField.FieldID %>></tag>
             </item>
  End Function

  Public Function GetAutoControl(oField As FieldMap.Entry) As XElement
    ' The character at index 2 of the field ID picks the control. "3" or "6" gives a SearchBox
    ' whose list tag uses characters 3–4, e.g. "05312" → list "12". Any other value gives a
    ' TextBox. IDs need at least five characters, or Substring throws.
    If oField.FieldID.Substring(2, 1).IsAnyOf("3", "6") Then
      Return <item Type="SearchBox" Left="1545" Width="2550" Height="300">
                 <tag Type="get" Value=<%= oField.FieldID %>></tag>
                 <tag Type="set" Value=<%= oField.FieldID %>></tag>
                 <tag Type="list" Value=<%= oField.FieldID.Substring(3, 2) %>></tag>
               </item>
    Else
      Return <item Type="TextBox" Left="1545" Width="2550" Height="300">
                 <tag Type="get" Value=<%= oField.FieldID %>></tag>
                 <tag Type="set" Value=<%= oField.FieldID %>></tag>
               </item>
    End If
  End Function

  ''' <summary>
  ''' Both documents load without PreserveWhitespace, so whitespace-only text between elements is
  ''' dropped before OuterXml is compared. Invalid strXML throws an XmlException.
  ''' </summary>
  Public Function IsDefaultForm(strXML As String) As Boolean
    Dim xmlDefaultDoc As New XmlDocument()

    xmlDefaultDoc.LoadXml(GetDefaultForm("Default"))

    Dim xmlDoc As New XmlDocument()
    xmlDoc.LoadXml(strXML)

    Return (xmlDefaultDoc.OuterXml = xmlDoc.OuterXml)
  End Function

  ''' <summary>
  ''' Matches an XML declaration or an &lt;xml&gt;/&lt;html&gt; start tag, optionally followed by
  ''' one element declaring xmlns:xsi, and then the version element. Every part has a length limit.
  ''' The version element must end right after its quoted value, with at most one space before
  ''' "/&gt;"; otherwise nothing matches.
  ''' </summary>
  Private moVersionRegEx As New Regex("<\??((xml)|(html)).{0,100}>\s{0,4}(<.{0,50}(xmlns:xsd.{0,200} )?xmlns:xsi.{0,200}>\s{0,4})?(<version value=.([0-9]{8}). ?/>\s{0,4}?<)", RegexOptions.Singleline Or RegexOptions.IgnoreCase)

  ''' <summary>
  ''' The eight digits are returned as a number, e.g. "20190315" → 20190315, so numeric comparison
  ''' follows date order. No match gives 0, which callers treat as unversioned.
  ''' </summary>
  Public Function GetCustomFormVersion(strXML As String) As Integer
    Dim Match As Match = moVersionRegEx.Match(strXML)

    If Match.Success Then
      Return MakeInt(Match.Groups(cnGroupNr_Ver).Value)
    Else
      Return 0
    End If
  End Function

  ''' <summary>
  ''' Group 6 spans the version element, the whitespace after it and the next tag's "&lt;"; group 7
  ''' holds only the digits.
  ''' </summary>
  Private Const cnGroupNr_Tag As Integer = 6
  Private Const cnGroupNr_Ver As Integer = 7

  Public Function StripCustomFormVersionTag(strXML As String) As String
    Dim Match As Match = moVersionRegEx.Match(strXML)

    If Match.Success Then
      ' Replacing group 6 with "<" removes the version element and its trailing whitespace, and
      ' restores the bracket of the following tag that the group consumed. String.Replace changes
      ' every occurrence of that exact text.
      Return strXML.Replace(Match.Groups(cnGroupNr_Tag).Value, "<")
    Else
      Return strXML
    End If
  End Function

  Public Sub GetUsedFieldsOfCustomForm(strXML As String, oErg As List(Of FieldMap.Entry), bSearchFieldIDsOnly As Boolean)
    ' The first pattern matches five-character IDs such as "05312", and the second matches names
    ' such as "AB_Name". With no word boundaries, fragments of longer numbers also match; only
    ' matches FieldMap.FieldLookup resolves are kept. Each is added once to oErg, which
    ' accumulates across calls. bSearchFieldIDsOnly stops after the first pattern.
    Dim idRegexSearchStrings() As Regex = {New Regex("(([0-9][0-9a-zA-Z])|([a-zA-Z][0-9]))[0-9](([0-9][0-9a-zA-Z])|([a-zA-Z][0-9]))"),
      New Regex("[0-9A-Z]{2}_[0-9A-Za-z]+")}

    For Each strIDRegexString As Regex In idRegexSearchStrings
      For Each oMatch As Match In strIDRegexString.Matches(strXML)
        Dim Field As FieldMap.Entry = FieldMap.FieldLookup(oMatch.ToString())
        If Field IsNot Nothing Then
          If Not oErg.Contains(Field) Then oErg.Add(Field)
        End If
      Next
      If bSearchFieldIDsOnly Then Exit For
    Next
  End Sub

  ''' <summary>
  ''' Grouping on 91001 returns each distinct form XML once, in column 0 of a 2-D array; the fields
  ''' from all of them merge into one list without duplicates.
  ''' </summary>
  Public Function GetUsedFieldIDsOfAllForms(DataBlock As clDataBlock) As List(Of FieldMap.Entry)
    Dim SQL As New clSQLQuery(DataBlock)

    SQL.AddField("91001", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
    Dim Forms(,) As Object
    Dim Ergebnis As New List(Of FieldMap.Entry)

    Forms = DataBlock.GetDataEngine.GetListFromQuery(SQL, False, False, Nothing, True, -1)
    For i As Integer = LBound(Forms) To UBound(Forms)
      GetUsedFieldsOfCustomForm(MakeText(Forms(i, 0)), Ergebnis, True)
    Next
    Return Ergebnis
  End Function

  ''' <summary>
  ''' Selects rows whose 91001 is not like "%version value =%", whose 91802 is below 4, whose 91801
  ''' is not empty and whose 91500 is 1. Each row is then either refreshed in place or reported.
  ''' </summary>
  Public Function GetRenewdModifiedCustomForms(oDataBlock As clDataBlock) As List(Of clRenewedCustomFormItem)
    Dim oRegexLineBreaks As New Regex("\s+")
    Dim colResult As New List(Of clRenewedCustomFormItem)
    Dim oQuery As New clSQLQueryNew(xtbl.CF.Table, enSqlFlags.None)
    oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNOT(New clSQLQueryNew.clCondition(New clRowData.clFieldData("91001", "%version value =%"), enClause_Operator.Clause_Like).GetSQL))
    oQuery.Where.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData("91802", "4"), enClause_Operator.Clause_LessThan))
    oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("91801"))
    oQuery.Where.AddSimplePart("91500", 1)
    For Each oRow In oQuery.GetRowDataList(oDataBlock)
      Dim oDefaultRow As String = GetDefaultForm(oRow.Key)
      Dim oCustomCurrent As String = oRow.FieldData("91001", Nothing).ValueString

      ' Whitespace is removed on both sides, so a stored form that equals the built-in default
      ' apart from formatting and the version tag counts as unmodified. Such rows are overwritten
      ' with the default and saved right here, so this function writes as well as reads.
      If GetCustomFormVersion(oDefaultRow) > 0 AndAlso oRegexLineBreaks.Replace(oCustomCurrent, "") = oRegexLineBreaks.Replace(StripCustomFormVersionTag(oDefaultRow), "") Then
        'customform ist im quelltext noch standard - regelt die form übers system - deshalb muss überall dort wo dieses customform aufgerufen wird
        'die originalform aktualisiert werden!
        oRow.SetFieldDataFromUser(FieldMap("91801"), oDefaultRow)
        oRow.SetFieldDataFromUser(FieldMap("91001"), oDefaultRow)
        oRow.Save(oDataBlock, Nothing, Nothing)
      Else
        ' Otherwise the default's version and the version stored in 91801 are compared as dates.
        ' Default 20230510 against 91801 version 20210101 is listed. An unversioned side becomes
        ' "0", TryParseExact fails and leaves Date.MinValue, and the row is skipped.
        Dim oCFOriginalDefaultVersion As String = MakeText(GetCustomFormVersion(oDefaultRow))
        Dim originalVersion As String = MakeText(GetCustomFormVersion(oRow.FieldData("91801", Nothing).ValueString))
        Dim dDefaultDate As Date
        Dim dOriginalDate As Date

        Date.TryParseExact(oCFOriginalDefaultVersion, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, dDefaultDate)
        Date.TryParseExact(originalVersion, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, dOriginalDate)

        If dDefaultDate > Date.MinValue AndAlso dOriginalDate > Date.MinValue AndAlso dDefaultDate > dOriginalDate Then
          colResult.Add(New clRenewedCustomFormItem(oRow, dDefaultDate, dOriginalDate))
        End If

      End If
    Next
    Return colResult
  End Function

  Public Function HasRenewedCustomForms(oDataBlock As clDataBlock) As Boolean
    ' Runs the full check, including the saves made for unmodified rows.
    Return GetRenewdModifiedCustomForms(oDataBlock).Count > 0
  End Function

  Public Function GetReadableRenewedCustomFormMessage(colRenewedCustomForms As List(Of clRenewedCustomFormItem)) As String
    ' An empty list gives an empty string; otherwise the result is a header line followed by one
    ' CrLf-separated line per item.
    If colRenewedCustomForms.Count = 0 Then Return String.Empty

    Dim ostrMessage As String = "Angepasste Oberflächen, deren Originale älter sind als der aktuelle Standard:"

    For Each oItem As clRenewedCustomFormItem In colRenewedCustomForms
      ostrMessage = ostrMessage & ControlChars.CrLf & _TF("Standardoberfläche {0} (Stand: {1}) ist neuer als die angepasste Standardoberfläche vom {2}", oItem.CustomFormRow.Key, oItem.DefaultDate, oItem.CurrentCustomOriginalFormDate)
    Next
    Return ostrMessage
  End Function

  Public Function ShowRenewedModifiedCustomForms(oDataBlock As clDataBlock) As Boolean
    ' The message is written as UTF-16 bytes to a temporary .txt file and opened with the shell's
    ' default handler. Returns True whenever there is something to report, even when the temp
    ' folder is missing and only an error is shown.
    Dim strMessage As String = GetReadableRenewedCustomFormMessage(GetRenewdModifiedCustomForms(oDataBlock))

    If IsNotEmpty(strMessage) Then
      Dim oErrorContent() As Byte = System.Text.Encoding.Unicode.GetBytes(strMessage)
      Dim TempFile As clFileName = GetTemporaryFileName("txt", True, "", "")
      If System.IO.Directory.Exists(TempFile.Path) Then
        WriteBinaryFile(TempFile.BuildUp, oErrorContent)
        ShellExecute("OPEN", TempFile.BuildUp, Nothing)
      Else
        ShowError(_TF("Die Datei mit den geänderten CustomForms kann nicht angezeigt werden. Der Pfad {0} existiert nicht.", TempFile.Path))
      End If
      Return True
    Else
      Return False
    End If

  End Function

  Public Sub UpdateCustomForms(oDataBlock As clDataBlock)
    Dim SQL As New clSQLQueryNew(xtbl.CF.Table, enSqlFlags.None)
    ' Only rows with 91500 false and type Main, Form or Config are streamed, one row at a time.
    SQL.Where.AddSimplePart("91500", False)
    SQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn("91802", (New clCustomForm.enCFType() {clCustomForm.enCFType.Main, clCustomForm.enCFType.Form, clCustomForm.enCFType.Config})))
    Dim RowStream As New clDataEngine.clRowStream(oDataBlock.GetDataEngine, SQL)
    RowStream.Start()
    Dim Row As clRowData = Nothing
    While RowStream.GetNewRow(Row)
      ' Keys ending in "_main" are skipped unless they start with "config_".
      If Not Row.Key.ToLower.EndsWith("_main") OrElse Row.Key.StartsWithCI("config_") Then
        Dim XML As String = Row.FieldData("91001", Nothing).ValueString
        Dim DefaultXML As String = GetDefaultForm(Row.Key)
        Dim GenForm As Integer = GetCustomFormVersion(XML)
        Dim newForm As Integer = GetCustomFormVersion(DefaultXML)

        ' GenForm 0 (no version tag) is never replaced, and equal versions are left alone. Stored
        ' 20200101 against default 20230510 is updated. Stored 20240101 against 20230510 is reset
        ' only when the resetcustomformstocurrentversion switch is used.
        If GenForm > 0 AndAlso (GenForm < newForm OrElse (mdGlobals.CommandLine.SwitchUsed("resetcustomformstocurrentversion") AndAlso GenForm > newForm)) Then
          'Update
          If Not oDataBlock.DataEngine.DBInfo.IsLocalCustomerDevDB Then
            ' Both XML fields take the default, 91916 takes its version, and 91914 and 91917 are
            ' cleared.
            Row.SetFieldDataFromUser(FieldMap("91001"), DefaultXML)
            Row.SetFieldDataFromUser(FieldMap("91801"), DefaultXML)
            Row.SetFieldData(New clRowData.clFieldData(FieldMap("91916"), newForm))
            Row.SetFieldData(New clRowData.clFieldData(FieldMap("91914"), Nothing))
            Row.SetFieldData(New clRowData.clFieldData(FieldMap("91917"), Nothing))
            Try
              clDataEngine.UpdateData_ApplyConfig(oDataBlock, Nothing, {Row}, User.UserID & ";" & "updatedefault", Nothing)
            Catch ex As Exception
              ' Row is copied because GetNewRow reassigns it on the next loop pass while the retry
              ' thread may still be running.
              Dim FailedRow As clRowData = Row
              ' Retries in the background up to ten more times without blocking the stream.
              ' Success sets nCnt to 10 to end the loop; only the tenth failed retry is logged.
              StartInThread(Sub()
                              Dim nCnt As Integer = 0
                              While nCnt < 10
                                Try
                                  clDataEngine.UpdateData_ApplyConfig(oDataBlock, Nothing, {FailedRow}, User.UserID & ";" & "updatedefault", Nothing)
                                  nCnt = 10
                                Catch ex2 As Exception
                                  nCnt += 1
                                  If nCnt > 9 Then LogException("mdCustomForm:SetDefaultForm", ex2)
                                End Try
                              End While
                            End Sub)
            End Try
          End If
        End If
      End If
    End While
  End Sub

  Public Class clRenewedCustomFormItem
    ''' <summary>
    ''' Holds the row and the two dates compared in GetRenewdModifiedCustomForms; Key reads through
    ''' to the row's key.
    ''' </summary>
    Sub New(oRow As clRowData, dDefaultDate As Date, dCurrentCustomFormOriginalDate As Date)
      Me.CustomFormRow = oRow
      Me.DefaultDate = dDefaultDate
      Me.CurrentCustomOriginalFormDate = dCurrentCustomFormOriginalDate
    End Sub
    <mdColumnStyle.NoColumn()>
    Public Property CustomFormRow As clRowData
    <mdColumnStyle.ColumnStyle("Name", "", -1, "", Width:=300)>
    Public ReadOnly Property Key As String
      Get
        Return CustomFormRow.Key
      End Get
    End Property
    <mdColumnStyle.ColumnStyle("Version (aktueller Standard)", "", -1, "", Width:=200)>
    Public Property DefaultDate As Date
    <mdColumnStyle.ColumnStyle("Version (original)", "", -1, "", Width:=200)>
    Public Property CurrentCustomOriginalFormDate As Date
  End Class

  ''' <summary>
  ''' Created on first use by GetOldi18nKeys and reused afterwards.
  ''' </summary>
  Private dis As Regex
  ''' <summary>
  ''' Invalid XML yields an empty list instead of an exception. Keys come from the node walk and,
  ''' unless debug flag "DISABLE_#82144" is set, from old-style $i18n markers in the whole text.
  ''' Entries are trimmed; those longer than 247 characters are dropped, and duplicates are kept.
  ''' </summary>
  Public Function Geti18nKeysFromXML(strXML As String) As List(Of String)
    Dim colResult As New List(Of String)
    Dim oKeys As List(Of String)

    Try
      If IsNotEmpty(strXML) Then
        Dim xmlDum As New Xml.XmlDocument()
        Try
          xmlDum.LoadXml(strXML)
        Catch ex As System.Xml.XmlException
          Return colResult
        End Try
        oKeys = Geti18nKeysFromXMLNodes(xmlDum.ChildNodes)
        If Not IsDebugFlagTrue("DISABLE_#82144", False) Then
          oKeys.AddRange(GetOldi18nKeys(xmlDum.OuterXml))
        End If
        If oKeys IsNot Nothing AndAlso oKeys.Count > 0 Then
          For Each Untersegment As String In oKeys
            If Untersegment.Trim.Length > 247 Then
              Using oReader As New IO.StringReader(Untersegment)
                oReader.ReadLine()
                ' Continue For is what drops the overlong entry; the reader only consumes one line
                ' and is disposed.
                Continue For
              End Using
            End If
            colResult.Add(Untersegment.Trim)
          Next
        End If
      End If

    Catch ex As Exception
      LogException("mdCustomForm:Geti18nKeysFromXML", ex)
    End Try
    Return colResult
  End Function

  ''' <summary>
  ''' Empty or invalid input returns a dictionary without keys, while parsed input always has both
  ''' "lookup" and "list", so callers indexing by key must allow for both cases.
  ''' </summary>
  Public Function GetSelectOptionsFromXML(strXML As String) As Dictionary(Of String, List(Of String))
    Dim ResultCollection As New Dictionary(Of String, List(Of String))
    Dim OptionCollection As Dictionary(Of String, List(Of String))

    Try
      If IsNotEmpty(strXML) Then
        Dim xmlDum As New Xml.XmlDocument()
        Try
          xmlDum.LoadXml(strXML)
        Catch ex As System.Xml.XmlException
          Return ResultCollection
        End Try

        OptionCollection = GetSelectOptionsFromXMLNodes(xmlDum.ChildNodes)
        Return OptionCollection
      End If
    Catch ex As Exception
      LogException("mdCustomForm:GetSelectOptionsFromXML", ex)
    End Try

    Return ResultCollection
  End Function

  ''' <summary>
  ''' Follows the same pattern: empty or invalid input gives an empty list, and other failures are
  ''' logged.
  ''' </summary>
  Public Function GetIncludedFormsFromXML(strXML As String) As List(Of String)
    Dim ResultCollection As New List(Of String)
    Dim FormCollection As List(Of String)

    Try
      If IsNotEmpty(strXML) Then
        Dim xmlDum As New Xml.XmlDocument()
        Try
          xmlDum.LoadXml(strXML)
        Catch ex As System.Xml.XmlException
          Return ResultCollection
        End Try

        FormCollection = GetIncludedFormsFromXMLNodes(xmlDum.ChildNodes)
        Return FormCollection
      End If
    Catch ex As Exception
      LogException("mdCustomForm:GetSelectOptionsFromXML", ex)
    End Try

    Return ResultCollection
  End Function
  ''' <summary>
  ''' Same pattern: parses, walks the nodes, returns an empty list on empty or invalid input, and
  ''' logs other failures.
  ''' </summary>
  Public Function GetProcessesFromXML(strXML As String) As List(Of String)
    Dim ResultCollection As New List(Of String)
    Dim FormCollection As List(Of String)

    Try
      If IsNotEmpty(strXML) Then
        Dim xmlDum As New Xml.XmlDocument()
        Try
          xmlDum.LoadXml(strXML)
        Catch ex As System.Xml.XmlException
          Return ResultCollection
        End Try

        FormCollection = GetProcessesFromXMLNodes(xmlDum.ChildNodes)
        Return FormCollection
      End If
    Catch ex As Exception
      LogException("mdCustomForm:GetSelectOptionsFromXML", ex)
    End Try

    Return ResultCollection
  End Function
  ''' <summary>
  ''' Attributes starting with "label", plus message, placeholder, title and description, are read
  ''' on every node, even on those whose content is skipped below. Nodes named script, html or
  ''' validator, or with a type attribute of "script" in any case, are not searched further.
  ''' </summary>
  Public Function Geti18nKeysFromXMLNodes(xmlNodes As XmlNodeList) As List(Of String)

    Dim colResult As New List(Of String)

    For Each xmlNode As XmlNode In xmlNodes
      Dim nodeText As String = xmlNode.Value

      ' Fragt alle Attribute mit label im Namen ab
      If xmlNode.Attributes IsNot Nothing Then
        For Each attribut As XmlAttribute In xmlNode.Attributes

          If IsNotEmpty(attribut.Name) AndAlso attribut.Name.StartsWith("label") Then
            AddTranslationKeyToList(colResult, attribut.Value)
          End If

        Next
      End If
      ' Übersetzungen aus bestimmten Attributen holen. Da weiß ich schon, daß da welche dabei sein könnten.
      If xmlNode.Attributes?.GetNamedItem("message") IsNot Nothing Then
        AddTranslationKeyToList(colResult, xmlNode.Attributes.GetNamedItem("message").Value)
      End If

      If xmlNode.Attributes?.GetNamedItem("placeholder") IsNot Nothing Then
        AddTranslationKeyToList(colResult, xmlNode.Attributes.GetNamedItem("placeholder").Value)
      End If

      If xmlNode.Attributes?.GetNamedItem("title") IsNot Nothing Then
        AddTranslationKeyToList(colResult, xmlNode.Attributes.GetNamedItem("title").Value)
      End If
      ' für die Helper
      If xmlNode.Attributes?.GetNamedItem("description") IsNot Nothing Then
        AddTranslationKeyToList(colResult, xmlNode.Attributes.GetNamedItem("description").Value)
      End If


      ' Alle Tags überspringen, die keine Übersetzungstexte beinhalten
      ' bzw. wenn es eigentlich welche wären nur die Tags nochmal durchsuchen

      If {"script", "html", "validator"}.Contains(xmlNode.Name) Then
        ' überspringen
        ' HTML: Da werden es eher mal zu viele sein und z.B. Titles z.B. so liegen würden,
        ' dass sie über eine eigene Csv laufen müssen
      ElseIf xmlNode.Attributes?.GetNamedItem("type")?.Value.ToLower.Equals("script") = True Then
        ' überspringen
        ' Script
      Else


        ' In text nodes every i18n[...] marker is replaced by its content and the whole resulting
        ' text is added. "Hallo i18n[Kunde]" → "Hallo Kunde", and text without markers is added
        ' unchanged. Marker content cannot contain "[" or "|".
        If nodeText IsNot Nothing AndAlso xmlNode.NodeType = XmlNodeType.Text Then
          Dim i18nKey As String
          i18nKey = System.Text.RegularExpressions.Regex.Replace(nodeText, "i18n\[([^[|]+)\]", Function(oMatch As Match) oMatch.Groups(1).Value)
          If Not String.IsNullOrWhiteSpace(i18nKey) Then
            AddTranslationKeyToList(colResult, i18nKey)
          End If
        End If

        ' übersetzung aus bestimmten Tags holen und dem Wert bearbeiten
        ' config
        If xmlNode.Name = "config" Then
          If xmlNode.Attributes?.GetNamedItem("name") IsNot Nothing Then
            If xmlNode.Attributes?.GetNamedItem("value") IsNot Nothing Then
              If MakeText(xmlNode.Attributes?.GetNamedItem("name").Value).IsAnyOfCI("placeholder", "title") Then
                AddTranslationKeyToList(colResult, xmlNode.Attributes.GetNamedItem("value").Value)
              End If
            End If
          End If
        End If
        If xmlNode.Attributes?.GetNamedItem("placeholdertext") IsNot Nothing Then
          AddTranslationKeyToList(colResult, xmlNode.Attributes.GetNamedItem("placeholdertext").Value)
        End If
        If xmlNode.Attributes?.GetNamedItem("text") IsNot Nothing Then
          AddTranslationKeyToList(colResult, xmlNode.Attributes.GetNamedItem("text").Value)
        End If


        ' Check for Child Nodes
        If xmlNode.HasChildNodes Then
          colResult.AddRange(Geti18nKeysFromXMLNodes(xmlNode.ChildNodes))
        End If
      End If
    Next

    Return colResult
  End Function

  ''' <summary>
  ''' Both keys exist from the start, so merging child results can index by key directly. Values of
  ''' lookup and list attributes are collected from every node depth-first, and duplicates are kept.
  ''' </summary>
  Public Function GetSelectOptionsFromXMLNodes(xmlNodes As XmlNodeList) As Dictionary(Of String, List(Of String))

    Dim ResultCollection As New Dictionary(Of String, List(Of String))
    ResultCollection.Add("lookup", New List(Of String))
    ResultCollection.Add("list", New List(Of String))

    For Each xmlNode As XmlNode In xmlNodes
      Dim strNodeText As String = xmlNode.Value

      If xmlNode.Attributes?.GetNamedItem("lookup") IsNot Nothing Then
        ResultCollection("lookup").Add(xmlNode.Attributes.GetNamedItem("lookup").Value)
      End If

      If xmlNode.Attributes?.GetNamedItem("list") IsNot Nothing Then
        ResultCollection("list").Add(xmlNode.Attributes.GetNamedItem("list").Value)
      End If

      ' Check for Child Nodes
      If xmlNode.HasChildNodes Then
        Dim childResult As Dictionary(Of String, List(Of String)) = GetSelectOptionsFromXMLNodes(xmlNode.ChildNodes)
        For Each kvp As KeyValuePair(Of String, List(Of String)) In childResult
          ResultCollection(kvp.Key).AddRange(kvp.Value)
        Next
      End If

    Next
    Return ResultCollection
  End Function

  ''' <summary>
  ''' Collects include@name, page@form and a page attribute on any element; element names are
  ''' compared case-sensitively. A page element with both form and page yields two entries.
  ''' </summary>
  Public Function GetIncludedFormsFromXMLNodes(xmlNodes As XmlNodeList) As List(Of String)

    Dim ResultCollection As New List(Of String)

    For Each xmlNode As XmlNode In xmlNodes
      Dim strNodeText As String = xmlNode.Value

      If xmlNode.Name.Equals("include") = True Then
        If xmlNode.Attributes?.GetNamedItem("name") IsNot Nothing Then
          ResultCollection.Add(xmlNode.Attributes.GetNamedItem("name").Value)
        End If
      End If
      If xmlNode.Name.Equals("page") = True Then
        If xmlNode.Attributes?.GetNamedItem("form") IsNot Nothing Then
          ResultCollection.Add(xmlNode.Attributes.GetNamedItem("form").Value)
        End If
      End If

      If xmlNode.Attributes?.GetNamedItem("page") IsNot Nothing Then
        ResultCollection.Add(xmlNode.Attributes.GetNamedItem("page").Value)
      End If

      ' Check for Child Nodes
      If xmlNode.HasChildNodes Then
        ResultCollection.AddRange(GetIncludedFormsFromXMLNodes(xmlNode.ChildNodes))
      End If

    Next
    Return ResultCollection
  End Function
  ''' <summary>
  ''' Collects Process@name, Button@name only when type is exactly "process", and a page attribute
  ''' on any element.
  ''' </summary>
  Public Function GetProcessesFromXMLNodes(xmlNodes As XmlNodeList) As List(Of String)

    Dim ResultCollection As New List(Of String)

    For Each xmlNode As XmlNode In xmlNodes
      Dim strNodeText As String = xmlNode.Value
      If xmlNode.Name.Equals("Process") = True Then
        If xmlNode.Attributes?.GetNamedItem("name") IsNot Nothing Then
          ResultCollection.Add(xmlNode.Attributes.GetNamedItem("name").Value)
        End If
      End If
      If xmlNode.Name.Equals("Button") = True Then
        If xmlNode.Attributes?.GetNamedItem("type") IsNot Nothing AndAlso xmlNode.Attributes.GetNamedItem("type").Value.Equals("process") Then

          If xmlNode.Attributes?.GetNamedItem("name") IsNot Nothing Then
            ResultCollection.Add(xmlNode.Attributes.GetNamedItem("name").Value)
          End If

        End If
      End If

      If xmlNode.Attributes?.GetNamedItem("page") IsNot Nothing Then
        ResultCollection.Add(xmlNode.Attributes.GetNamedItem("page").Value)
      End If

      ' Check for Child Nodes
      If xmlNode.HasChildNodes Then
        ResultCollection.AddRange(GetProcessesFromXMLNodes(xmlNode.ChildNodes))
      End If

    Next
    Return ResultCollection
  End Function

  ''' <summary>
  ''' Null or empty keys are ignored; otherwise the value is split and every piece is added, empty
  ''' pieces included.
  ''' </summary>
  Private Sub AddTranslationKeyToList(colTranslations As List(Of String), strKey As String)
    If IsNotEmpty(strKey) Then
      colTranslations.AddRange(strKey.Split("||", StringSplitOptions.None))
    End If
  End Sub

  ''' <summary>
  ''' Finds old-style "$i18n:key" markers; group 2 is the text up to the next colon, e.g.
  ''' "$i18n:Kunde:(x)" → "Kunde". Without a closing colon, the key runs on to the next colon
  ''' anywhere in the text.
  ''' </summary>
  Public Function GetOldi18nKeys(strXML As String) As List(Of String)
    Dim colResult As New List(Of String)

    If dis Is Nothing Then
      dis = New Regex("(\$i18n:)([^:]*)(:)?(\(.*\))?")
    End If

    For Each oMatch As Match In dis.Matches(strXML)
      colResult.Add(oMatch.Groups(2).Value)
    Next

    Return colResult

  End Function



End Module

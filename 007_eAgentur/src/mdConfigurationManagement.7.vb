Imports System.Buffers

Imports System.Text.RegularExpressions
Imports eAgentur.Globals
Imports eAgenturNET.eAgentur.Configuration

Partial Public Module mdConfigurationManagement

    ''' <summary>
    ''' Get the file path, the onject would be stored into when pushing to configuration management.
    ''' </summary>
    ''' <param name="oRow"></param>
    ''' <param name="strSearchname"></param>
    ''' <returns></returns>
    Friend Function GetFileName(oRow As clRowData, Optional ByRef strSearchname As String = Nothing) As String
        Dim strPath As String = ""

        ' Cases that never assign strSearchname keep the caller's value, so callers pass it in
        ' empty.
        Select Case oRow.TableID
            Case "62"
                strPath = TablePathMapping(oRow.Table)
            Case "90"
                strPath = TablePathMapping(oRow.Table)
                strSearchname = oRow.FieldData("90001").ValueString
            Case "97"
                strPath = TablePathMapping(oRow.Table)
            Case "91"
                strPath = TablePathMapping(oRow.Table)
            Case "A0"
                strPath = TablePathMapping(oRow.Table)
                strSearchname = oRow.FieldData("A0800").ValueString
            Case "33"
                strPath = TablePathMapping(oRow.Table)
            Case "59"
                strPath = TablePathMapping(oRow.Table)
            Case "9H"
                strPath = TablePathMapping(oRow.Table)
                ' A "_<Settings.UID>_" segment becomes "_configuration_", the same text as
                ' ConfigurationOwner.
                strSearchname = oRow.FieldData("9H800").ValueString.Replace("_" + Settings.UID + "_", "_configuration_")
            Case "79"
                strPath = LookupBasePath
            Case "06" 'Nur PlugIn
                strPath = TablePathMapping(oRow.Table)
            Case "46"
                ' TrimEnd keeps one slash before the 46100 subfolder. Example: "x/" and "abc" give
                ' "x/abc".
                strPath = TablePathMapping(oRow.Table).TrimEnd("/"c) + "/" + oRow.FieldData("46100").ValueString
            Case "18"
                strPath = TablePathMapping(oRow.Table)
                strSearchname = oRow.FieldData("18800").ValueString
            Case "58"
                strPath = TablePathMapping(oRow.Table)
                strSearchname = oRow.FieldData("58800").ValueString
            Case "12"
                strPath = TablePathMapping(oRow.Table)
                strSearchname = oRow.FieldData("12800").ValueString
            Case "6U" 'Nur ES
                strPath = TablePathMapping(oRow.Table)
                strSearchname = oRow.FieldData("6U800").ValueString
            Case "2G" 'Nur ES
                strPath = TablePathMapping(oRow.Table)
                strSearchname = oRow.FieldData("2G800").ValueString
            Case "7S" 'Nur ES
                strPath = TablePathMapping(oRow.Table)
                strSearchname = oRow.FieldData("7S800").ValueString
            Case "7N"
                strPath = TablePathMapping(oRow.Table)
                strSearchname = oRow.FieldData("7N800").ValueString
            Case "B1"
                strPath = TablePathMapping(oRow.Table)
                strSearchname = oRow.FieldData("B1800").ValueString
            Case "B9"
                strPath = TablePathMapping(oRow.Table)
                strSearchname = oRow.FieldData("B9800").ValueString
            Case "9D"
                strPath = TablePathMapping(oRow.Table)
                strSearchname = oRow.FieldData("9D800").ValueString + "_" + oRow.FieldData("9D801").ValueString
            Case "64" 'Nur eA
                strPath = TablePathMapping(oRow.Table)
            Case "2A"
                strPath = TablePathMapping(oRow.Table)
            Case "9S"
                strPath = TablePathMapping(oRow.Table)
                ' 9S606 is appended only when it is filled, so there is no trailing "_".
                strSearchname = oRow.FieldData("9S800").ValueString + If(oRow.FieldData("9S606").Empty, "", "_" + oRow.FieldData("9S606").ValueString)
            Case "8E"
                strPath = TablePathMapping(oRow.Table)
            Case "56"
                strPath = TablePathMapping(oRow.Table)
            Case "57"
                strPath = TablePathMapping(oRow.Table)
            Case "21"
                strPath = ProductConfigurationBasePath + oRow.Owner
            Case "24"
                strPath = AccountingConfigurationBasePath + oRow.Key
            Case "93"
                ' InternalCode rows go to ixberen/code under a fixed name. All other rows get no
                ' search name here, whatever the caller passed.
                strPath = If(oRow.FieldData("93000").ValueString = "InternalCode", "ixberen/code", GlobalSettingsPath)
                strSearchname = If(oRow.FieldData("93000").ValueString = "InternalCode", "t93_Settings", "")
            Case "Q2"
                strPath = TablePathMapping(oRow.Table)
            Case "P0"
                strPath = TablePathMapping(oRow.Table)
                strSearchname = oRow.FieldData("P06Q2").ValueString + "_" + oRow.FieldData("P0621").ValueString + "_" + oRow.FieldData("P0800").ValueString
            Case "R2"
                strPath = TablePathMapping(oRow.Table)
                strSearchname = oRow.FieldData("R2800").ValueString
            Case "R3"
                strPath = TablePathMapping(oRow.Table)
                strSearchname = oRow.FieldData("R3800").ValueString
            Case "R4"
                strPath = TablePathMapping(oRow.Table)
                strSearchname = oRow.FieldData("R4800").ValueString
            Case "P3"
                strPath = TablePathMapping(oRow.Table)
                strSearchname = oRow.FieldData("P3800").ValueString
            Case "S2"
                strPath = TablePathMapping(oRow.Table)
                strSearchname = oRow.FieldData("S2800").ValueString
            Case "H0"
                strPath = TablePathMapping(oRow.Table)
            Case "9R"
                strPath = TablePathMapping(oRow.Table)
                ' The prefix is "global" when 9R802 is empty and "Unknown_Table" when its table ID
                ' is not in TableMap, then "_" and 9R800.
                strSearchname = (If(oRow.FieldData("9R802").Empty, "global", If(TableMap.ContainsKey(oRow.FieldData("9R802").ValueString), TableMap(oRow.FieldData("9R802").ValueString).Entity, "Unknown_Table"))) + "_" + oRow.FieldData("9R800").ValueString
            Case Else
                If oRow.TableID = "00" Then
                    ' 00000 must have at least two characters, otherwise Substring throws.
                    strPath = FieldMapBasePath + oRow.FieldData("00000").ValueString.Substring(0, 2)
                Else
                    strPath = TablePathMapping(oRow.Table)
                    If mcolNameFields.ContainsKey(oRow.TableID) Then
                        strSearchname = ""
                        For Each strField As String In mcolNameFields(oRow.TableID)
                            ' The separator is added only once something has been collected, so
                            ' leading empty fields leave no "_" at the front.
                            If IsNotEmpty(strSearchname) Then strSearchname &= "_"
                            strSearchname &= oRow.FieldData(strField).ValueString
                        Next
                    End If
                End If
        End Select

        ' The search name is prefixed with "_" only when there is one, so rows without it end in
        ' "<key>.xml".
        If IsNotEmpty(strSearchname) Then strSearchname = "_" & BeautifyName(strSearchname, False)

        ' The key's characters matched below become "_"; the entities come before the bare "&", so
        ' "&amp;" turns into a single "_". Example: base "ixberen/product/", key "a.b" and search
        ' name "_X" give "ixberen/product/a_b_X.xml".
        Return strPath.TrimEnd("/"c) & "/" & oRow.Key.RegexReplace("(\n|\\|\t|\/|\.|/|\?|\*|%|:|<|>|\""|\||&amp;|&lt;|&gt;|&quot;|&|\)|\()", "_") & strSearchname & ".xml"
    End Function

    ''' <summary>
    ''' A record counts as pushed when at least one CE row has the computed file path in 9V800. It
    ''' returns False for an empty id or a row that is not found.
    ''' </summary>
    Public Function IsPushedToConfigurationManagement(ByVal oDataBlock As clDataBlock, ByVal oId As clRowIdentifier) As Boolean
        If oId Is Nothing OrElse oId.IsEmpty Then Return False
        Dim oRow As clRowData = oDataBlock.QueryRow(oId)

        If oRow.Status = clRowData.enRowStatus.enReady Then
            Dim oQuery As New clSQLQueryNew(xtbl.CE.Table)
            Dim strSearchname As String = String.Empty

            oQuery.Fields.Add(New clSQLQueryNew.clGroupFunctionField("9V000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
            ' The search name starts empty, so only values taken from the row go into the path.
            oQuery.Where.AddSimplePart("9V800", GetFileName(oRow, strSearchname))

            Return oDataBlock.GetDataEngine().GetIntFromQuery(oQuery) > 0
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The owner is set on the passed row itself before any ignore check, so it is changed even
    ''' when Nothing is returned.
    ''' </summary>
    Friend Function GetGitHash(oConfigRow As clRowData) As String
        ChangeOwnerInConfigurationRow(oConfigRow, ConfigurationOwner)
        Dim strXML As String

        If oConfigRow.Table.ContainsConfigIgnoreColumn Then
            If oConfigRow.ContainsField(oConfigRow.Table.ConfigIgnoreField) Then
                'This row is not supposed to appear in the Configuration Management, ignore
                If oConfigRow.FieldData(oConfigRow.Table.ConfigIgnoreField).ValueBoolean Then Return Nothing
            End If
        End If

        ' Table 98 rows are hashed only for UserSpecial and group. Rows without 98800 still pass.
        If oConfigRow.TableID = "98" AndAlso oConfigRow.ContainsField("98800") AndAlso Not oConfigRow.FieldData("98800").ValueString.IsAnyOf("UserSpecial", "group") Then
            'Neither user nor group is pushed to configuration management, ignore
            Return Nothing
        End If


        strXML = oConfigRow.ToConfigXML
        ' Line endings are normalised so the same record always gives the same bytes and the same
        ' hash.
        strXML = strXML.Replace(vbCrLf, vbLf) 'make sure line breaks are always unix style
        Return clGitlabApi.CalcBlobHash(System.Text.Encoding.UTF8.GetBytes(strXML))
    End Function

    Friend Function GetGitHash(colRows As List(Of clRowData)) As String
        ' Unlike the single-row overload, this changes no owner and skips no rows.
        Dim strXML As String = clRowData.RowListToConfigXML(colRows).Replace(vbCrLf, vbLf)
        Return clGitlabApi.CalcBlobHash(System.Text.Encoding.UTF8.GetBytes(strXML))
    End Function

    ''' <summary>
    ''' The folder is chosen from the first row only, so all rows in oFile are expected to share it.
    ''' </summary>
    Friend Function GetFileName(oFile As List(Of clRowData), strOwner As String, Optional ByRef riTarget As clRowIdentifier = Nothing, Optional ByRef strSearchname As String = Nothing) As String

        'If the first row in this file belongs to a product table, the file should be stored at ixberen\product\<ProductCode>. 
        'System files should be stored at ixberen\system and accounting files in ixberen\accounting\<ClientCode>.	
        If oFile.First.Table.OwnerType = enOwnerType.enOwnerProdukt Then
            GetFileName = ProductConfigurationBasePath + strOwner
        ElseIf oFile.First.Table.OwnerType = enOwnerType.enOwnerMandant Then
            GetFileName = AccountingConfigurationBasePath + strOwner
        ElseIf oFile.First.TableID = "9S" Then
            'Es handelt sich um einen ausgelagerten Screen<br />- müssten nach ixberen/product/<Produktname>/<Detailtabelle>/xxx.xml abgelegt werden.
            'Nach einigen Überlegungen wäre es konsequenter, sie gar nicht in ixberen/product abzulegen sondern in den regulären Produkt-Ordner 
            'Internetportal und dann dort unterhalb des Ordners wo die Funktion liegt.
            'In v41 wird müssten CMS-Screens (d.h. die Kombinationen aus Internetportal und XML- bzw CS-Seite (Diese sind über eine PageKey Spalte verbunden))
            'ein einem cms-Ordner stehen (also: Internetportal/cms). Als Unterordner kommen hier dann Web, Webservice, Cloud, Context-Menu, CS-Page, usw. in infrage.

            riTarget = New clRowIdentifier(oFile.First.FieldData("9S803").ValueString, oFile.First.FieldData("9S804").ValueString, oFile.First.FieldData("9S805").ValueString)
            GetFileName = TablePathMapping(riTarget.Table)
            Dim strFunction As String = String.Empty
            If riTarget.Table.OwnerType = enOwnerType.enOwnerProdukt Then
                GetFileName += riTarget.Owner
                If riTarget.TableID <> "21" Then
                    'Handle all detials not stored inside the function table as a subfolder
                    strFunction = "/" + riTarget.Table.Entity
                End If
            End If
            ' Screens go into a "cms" folder. Product targets outside table 21 also get a
            ' subfolder named after their entity.
            GetFileName = GetFileName.TrimEnd("/"c) + "/cms" + strFunction
            ' This branch names the file after the target key and ignores strSearchname.
            Return GetFileName & "/" & oFile.First.Table.Entity & "_" & BeautifyName(riTarget.Key, True) & ".xml"
        Else
            GetFileName = TablePathMapping(oFile.First.Table)
        End If

        ' strSearchname is used exactly as passed: no "_" is added and BeautifyName is not
        ' applied.
        Return GetFileName & "/" & oFile.First.Table.Entity & strSearchname & ".xml"
    End Function

    ''' <summary>
    ''' Check if ConfigPath is filled correctly. If not all ConfigPaths are set a big update query will be issued.
    ''' </summary>
    ''' <param name="oDataBlock">Database connection</param>
    ''' <returns>True if configPath is set correctly</returns>
    Public Function CheckLocalElementsForConfigData(oDataBlock As clDataBlock, oProgress As clProgressCallback) As Boolean
        ' The first empty config path starts a full update and ends the scan. The result is always
        ' True.
        For Each ct As enConfigType In [Enum].GetValues(GetType(enConfigType))
            If ct = enConfigType.enNone Then Continue For
            'Check all Config Rows for ConfigPath
            For Each oRow As clRowData In GetRows(oDataBlock, ct, oProgress)
                Dim oConfgPath = oRow.FieldData(oRow.Table.ConfigPathField)
                If oConfgPath.Empty Then
                    UpdateConfigElementRecords(oDataBlock, oProgress)
                    Return True
                End If
            Next
            'Check all ConfigRowSets for ConfigPath
            For Each oListOfRows In GetRowSets(oDataBlock, ct)
                For Each oRow As clRowData In oListOfRows
                    Dim oConfgPath = oRow.FieldData(oRow.Table.ConfigPathField)
                    If oConfgPath.Empty Then
                        UpdateConfigElementRecords(oDataBlock, oProgress)
                        Return True
                    End If
                Next
            Next
        Next
        Return True
    End Function

    Public Sub UpdateConfigElementRecords(ByVal oDataBlock As clDataBlock, oProgress As clProgressCallback)
        ' The budget counts every enum value, including the skipped enNothing, plus one for the
        ' final clear step.
        If oProgress IsNot Nothing Then oProgress.ProgressMax += [Enum].GetValues(GetType(enConfigType)).Length + 1

        For Each ct As enConfigType In [Enum].GetValues(GetType(enConfigType))
            If ct = enConfigType.enNone Then Continue For
            If ct = enConfigType.enAifConfig AndAlso Software = enSoftware.enIxbeRen Then
                ' AIF config is skipped when Q2 is mapped but lacks the hash or path column. If Q2
                ' is not mapped at all, it is still updated.
                If TableMap.ContainsKey("Q2") AndAlso (Not TableMap.ContainsKey("Q2") OrElse Not (TableMap("Q2").ContainsConfigHashColumn AndAlso TableMap("Q2").ContainsConfigPathColumn)) Then Continue For
            End If
            UpdateConfigElementRecords(oDataBlock, oProgress, ct)
        Next

        'check other table for potentual new columns like *.HashContent *.ConfigVersion
        ClearNonConfigElementRecords(oDataBlock, oProgress)
    End Sub
End Module

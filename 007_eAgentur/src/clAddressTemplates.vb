' Rebuilds the database address functions from the stored address templates, and checks or
' evaluates single templates. UpdateUDF reads every template row, test-runs each one through
' CheckTemplate and joins them into one function body. It hashes that body and creates or alters
' GetAdressePR and GetAdresse only when forced, when the function is missing or when the hash
' stored in the database differs. It then derives GetAddressForRow from the same script.
' UpdateDefaultTemplates replaces stored templates that are older than the shipped defaults and
' calls UpdateUDF if any row changed.
Imports System.Data.Common
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports xpCore
Imports eAgentur.Fields

Public Class clAddressTemplates
#Region "UDFs"
    ''' <summary>
    ''' Passed as the pattern name to GetAdresse to read back the stored hash, and to
    ''' DBLayer.AppendVersion to store it, so both sides must use the same name.
    ''' </summary>
    Const cstrVersionName As String = "VERSION"

    ''' <summary>
    ''' Always forces recreation, so the hash comparison in the main overload never decides here.
    ''' </summary>
    Public Shared Sub UpdateUDF(DataBlock As clDataBlock, frmParent As clFormWrapper)
        UpdateUDF(DataBlock.GetDataEngine(), frmParent, True)
    End Sub

    ''' <summary>
    ''' With bForceRecreate False, the functions are rewritten only when GetAdressePR is missing or
    ''' the hash returned for cstrVersionName differs from the hash of the current template code.
    ''' </summary>
    Public Shared Sub UpdateUDF(Engine As clDataEngine, frmParent As clFormWrapper, bForceRecreate As Boolean)
        Dim oSQLQueryNew = New clSQLQueryNew(enSqlFlags.None)
        oSQLQueryNew.Fields.AddRange(xtbl.AM.Table.Fields)

        Dim sbFunctions As New StringBuilder

        ' Ensures a GetAdressePR exists before the templates are tested, so the existence check
        ' further down finds it and chooses ALTER.
        If Not Engine.CheckSQLFunctionExists("GetAdressePR") Then
            Engine.ExecLayer.Execute(String.Format(SQLFunctions.GetAdressePR, "CREATE", "/* Platzhalter */", "Auto", Date.MinValue.ToString("dd.MM.yyyy HH:mm:SS", CultureInfo.InvariantCulture)))
        End If

        For Each rw As DataRow In Engine.GetDataTableFromQuery(oSQLQueryNew.GetSQL).Rows
            Dim oRow As clRowData = New clRowData("B1", rw)
            ' The test run uses ID "test"; CheckTemplate reports an exception as text starting
            ' with "Error", and the first failing template aborts the whole update before any
            ' function is touched.
            Dim strSQL As String = CheckTemplate(Engine, oRow.FieldData("B1801").ValueString, "test")
            If IsNotEmpty(strSQL) AndAlso strSQL.StartsWith("Error") Then
                ShowError(frmParent, _TF("Das Adressmuster mit der ID {1}, Name={0} ist nicht korrekt. Die Funktion GetAdresse kann nicht erzeugt werden.", oRow.FieldData("B1800").ValueString, oRow.Key) & vbCrLf & strSQL)
                Exit Sub
            End If
            Dim strCondition As String = oRow.FieldData("B1801").ValueString
            ' Templates reference @Reserved, while the generated function exposes @VertragsNr; a
            ' Nothing result becomes an empty string.
            strCondition = Coalesce(strCondition.Replace("@Reserved", "@VertragsNr"), "")
            AppendSQLCode(sbFunctions, oRow.FieldData("B1800").ValueString, strCondition)
        Next

        Dim oTrans As clExecLayer.clSqlTransaction = Nothing
        Try
            Dim bFunctionExists As Boolean = Engine.CheckSQLFunctionExists("GetAdressePR")
            ' The hash covers only the concatenated template code, so unchanged templates give the
            ' same hash and skip the rewrite.
            Dim strHash As String = clCryptoAPI.CreateHash(sbFunctions.ToString())
            Dim strSql As String = String.Format(DBLayer.SQL_GETADRESSEPR, If(bFunctionExists, "ALTER", "CREATE"), sbFunctions.ToString(), "Auto", Now.ToString("dd.MM.yyyy HH:mm:SS", CultureInfo.InvariantCulture))

            ' Example: not forced, function exists and the stored hash equals strHash, so no
            ' transaction is opened, but GetAddressForRow is still refreshed below.
            If bForceRecreate OrElse Not bFunctionExists OrElse MakeText(GetAdresse(Engine, clAddressTemplates.cstrVersionName, String.Empty)) <> strHash Then
                oTrans = Engine.ExecLayer.TryBeginTrans
                DBLayer.AppendVersion(sbFunctions, cstrVersionName, strHash)

                Engine.ExecLayer.Execute(strSql)

                ' GetAdresse is created or altered inside the same transaction as GetAdressePR.
                Engine.ExecLayer.Execute(String.Format(DBLayer.SQL_GETADRESSE, If(Engine.CheckSQLFunctionExists("GetAdresse"), "ALTER", "CREATE"), "Auto", Now.ToString("dd.MM.yyyy HH:mm:SS", CultureInfo.InvariantCulture)), False)
                DBLayer.SetSQLRights(Engine)

                Engine.ExecLayer.CommitTrans(oTrans)
            End If
            ' Runs whether or not the functions were rewritten, and is fed the GetAdressePR script
            ' text built above.
            UpdateGetRowForAddressFunction(Engine, strSql)
        Catch ex As Exception
            Engine.ExecLayer.RollbackTrans(oTrans)
            ShowError(frmParent, ex, _T("Die Erzeugung der GetAdresse-Funktion ist fehlgeschlagen."), True)
        Finally
            Engine.ExecLayer.RollbackTrans(oTrans)
        End Try

        Try
            ' Rights are set again outside the transaction; a failure here is reported separately
            ' and does not undo the function changes.
            DBLayer.SetSQLRights(Engine)
        Catch ex As Exception
            ShowError(frmParent, ex, _T("Das neu setzen der Rechte auf die SQL Funktionen ist fehlgeschlagen."), True)
        End Try

    End Sub

    Private Shared Sub AppendSQLCode(sbSQL As StringBuilder, strName As String, strSQL As String)
        DBLayer.AppendSQLCode(sbSQL, strName, strSQL)
    End Sub
#End Region

    ''' <summary>
    ''' Produces GetAddressForRow from the GetAdressePR script: it renames the function, turns
    ''' referenced AD_ columns into extra parameters, drops the AD_ID lookup condition, and writes
    ''' the result only if it differs from the existing definition.
    ''' </summary>
    Friend Shared Sub UpdateGetRowForAddressFunction(oDataEngine As clDataEngine, strGetAddressPrStoredProcedure As String)
        '...GetAddressForRow wird benötigt, um die Funktion GetAdresse für Errata Updates anzupassen.
        '...Es betrifft alle Entwicklungs- und PV Datenbanken, in fällen, wo die Funktion GetAddressForRow nicht existiert!
        '...Dieser Fehler tritt nur bei PV DB's auf, wenn ein Update-Lauf nicht erfolgreich komplett durchgelaufen ist.

        Dim lstParams As New List(Of DbParameter)

        'Zusätzliche UDFs, die sonst nicht in der Funktion benuzt wurden. (eg.: AD_ID udf)
        Dim adFieldnames As New List(Of String)
        ' These columns stay as plain column references and never become parameters.
        adFieldnames.Add("AD_ID")
        adFieldnames.Add("AD_ParentID")


        ' Maps each upper-cased field name to its SQL type; its order drives both the parameter
        ' declarations and the arguments of the inner self-call.
        Dim udfParams = New Dictionary(Of String, String)


        Dim strGetRowFunctionSql As String = strGetAddressPrStoredProcedure.Replace("GetAdressePR", "GetAddressForRow")
        ' Line comments and quoted literals are matched as whole alternatives, so AD_ names inside
        ' them are consumed without a capture and stay untouched. Otherwise an AD_ name framed by
        ' whitespace, operators, parentheses or commas is captured lazily up to the next
        ' delimiter. Example: " AD_Name," becomes " @AD_Name," on SQL Server and " Funct_AD_Name,"
        ' otherwise.
        strGetRowFunctionSql = Regex.Replace(strGetRowFunctionSql,
                                             "(?:--.*?\n|'.*?'|[\s=\(\)\+\-!,](?<fieldname>AD_.+?)[\s=\(\)\+\-!,])",
                                             Function(oMatch As Match)
                                                 If oMatch.Groups("fieldname").Success AndAlso Not adFieldnames.Contains(oMatch.Groups("fieldname").Value) Then
                                                     Dim strFieldName As String = oMatch.Groups("fieldname").Value.ToUpper
                                                     If Not udfParams.ContainsKey(strFieldName) Then
                                                         ' Names not found in the field map are left
                                                         ' unchanged and get no parameter.
                                                         Dim oFieldEntry = FieldMap.FieldbyRealName(strFieldName)

                                                         If oFieldEntry IsNot Nothing Then
                                                             ' The type depends on the field type and on whether
                                                             ' the field ID ends in "999".
                                                             Dim strParamType As String = DBLayer.GetSQLFieldType(oFieldEntry.FieldType, oFieldEntry.FieldID.EndsWith("999"))
                                                             udfParams.Add(strFieldName, strParamType)
                                                         Else
                                                             Return oMatch.Value
                                                         End If
                                                     End If
                                                     ' The key is upper case, so the same column written
                                                     ' in different cases shares one parameter.
                                                     Return oMatch.Value.Replace(oMatch.Groups("fieldname").Value, If(DBLayer.SQLServer, "@", "Funct_") & oMatch.Groups("fieldname").Value)
                                                 End If
                                                 Return oMatch.Value
                                             End Function
                                            )

        'Add params
        Dim iParamsPos = strGetRowFunctionSql.IndexOf(" FUNCTION ")
        ' The closing parenthesis of the parameter list is the last ")" before RETURNS, searched
        ' backwards only as far as the FUNCTION keyword.
        Dim iParamsEndPos = strGetRowFunctionSql.IndexOf("RETURNS", iParamsPos)
        Dim iLastTermination = strGetRowFunctionSql.LastIndexOf(")"c, iParamsEndPos, iParamsEndPos - iParamsPos)
        Dim strParamsDefinitions As String = String.Join("", udfParams.Select(Function(x) ", " & If(DBLayer.SQLServer, "@", "Funct_") & x.Key & " " & x.Value & vbCrLf))

        ' New declarations are placed before that parenthesis, e.g. "(@Muster ...)" becomes
        ' "(@Muster ..., @AD_NAME type)".
        strGetRowFunctionSql = strGetRowFunctionSql.Insert(iLastTermination, strParamsDefinitions)
        ' The row is now identified by the new parameters, so the condition that looked up AD_ID
        ' through GetAdressId or GetAdressIdForEtikett is replaced by the always-true " 1=1".
        strGetRowFunctionSql = strGetRowFunctionSql.RegexReplace("\s*(Agentur_AD_Adressen\s*\.\s*)?AD_ID\s*=\s*(dbo\s*\.)?\s*(GetAdressId|GetAdressIdForEtikett)\(.*?\)", " 1=1")


        'Parameters on function call
        Dim strParameters As String = String.Join("", udfParams.Keys.Select(Function(x) "," & If(DBLayer.SQLServer, "@", "Funct_") & x))

        ' An empty result means GetAddressForRow does not exist yet, so the script keeps CREATE.
        Dim strGetAddressForRowSql As String = MakeText(DBLayer.GetSQLFunctionDefinition("GetAddressForRow", oDataEngine.ExecLayer))

        ' Compared before the self-call is rewritten, so an identical definition exits without
        ' executing anything.
        If strGetAddressForRowSql = strGetRowFunctionSql Then Exit Sub

        If IsNotEmpty(strGetAddressForRowSql) Then
            strGetRowFunctionSql = strGetRowFunctionSql.Replace("CREATE FUNCTION", "ALTER FUNCTION")
        End If

        Dim oTransaction As clExecLayer.clSqlTransaction = Nothing
        Try
            oTransaction = oDataEngine.ExecLayer.BeginTrans()

            ' The self-call is commented out and replaced by SELECT NULL for the first execution,
            ' so the function can be compiled before its new signature exists; it is restored and
            ' executed a second time afterwards.
            strGetRowFunctionSql = Regex.Replace(strGetRowFunctionSql, "SELECT dbo.GetAddressForRow\((.*?)\)", Function(oMatch As Match) "SELECT NULL -- dbo.GetAddressForRow(" & oMatch.Groups(1).Value & strParameters & ")")


            oDataEngine.ExecLayer.ExecuteScalar(strGetRowFunctionSql)
            strGetRowFunctionSql = Regex.Replace(strGetRowFunctionSql, "SELECT NULL -- dbo.GetAddressForRow\(", Function(oMatch As Match) "SELECT dbo.GetAddressForRow(")

            oDataEngine.ExecLayer.ExecuteScalar(strGetRowFunctionSql)

            oDataEngine.ExecLayer.CommitTrans(oTransaction)
            ' Clearing the variable marks the commit, so the Finally block rolls back only when an
            ' execution failed.
            oTransaction = Nothing
        Finally
            If oTransaction IsNot Nothing Then oDataEngine.ExecLayer.RollbackTrans(oTransaction)
        End Try


    End Sub

    ''' <summary>
    ''' Collects the shipped default template rows from table B1 by key; Dictionary.Add throws if
    ''' two defaults share a key.
    ''' </summary>
    Public Shared Sub UpdateDefaultTemplates(DataBlock As clDataBlock)
        Dim oTemplates As New Dictionary(Of String, clRowData)

        For Each oDefault In clDefaultEntries.LoadDefaults(enOwnerType.enOwnerVertrieb)
            For Each oRow In oDefault.Rows
                If oRow.TableID = "B1" Then
                    oTemplates.Add(oRow.Key, oRow)
                End If
            Next
        Next

        Dim oSQLQueryNew = New clSQLQueryNew(enSqlFlags.None)
        oSQLQueryNew.Fields.AddRange(xtbl.AM.Table.Fields)

        Dim bTemplateUpdated As Boolean = False
        For Each rw As DataRow In DataBlock.GetDataEngine().GetDataTableFromQuery(oSQLQueryNew.GetSQL).Rows
            Dim oRow As clRowData = New clRowData("B1", rw)
            Dim strVersion As String = clDataEngine.GetVersionNumber(oRow.FieldData("B1801").ValueString)
            ' Only templates that exist both in the database and in the defaults and carry a
            ' version number are considered; each default is removed once matched.
            If oTemplates.ContainsKey(oRow.Key) AndAlso IsNotEmpty(strVersion) Then
                Dim oDefault As clRowData = oTemplates(oRow.Key)
                oTemplates.Remove(oRow.Key)
                Dim strDefaultVersion As String = clDataEngine.GetVersionNumber(oDefault.FieldData("B1801").ValueString)
                ' Versions are compared as strings, not numbers, e.g. "1.2" < "1.3" is True, and
                ' then the default template text replaces the stored one.
                If strVersion < strDefaultVersion Then
                    oRow.SetFieldData(oDefault.FieldData("B1801"))
                    oRow.Save(DataBlock, Nothing, Nothing)
                    bTemplateUpdated = True
                End If
            End If

        Next

        If bTemplateUpdated Then
            'Funktionen erzeugen
            Try
                ' Without a parent form, errors from the rebuild are swallowed, so a failed
                ' rebuild leaves the saved templates in place.
                UpdateUDF(DataBlock, Nothing)
            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try
        End If

    End Sub

    Public Shared Function CheckTemplate(
       oDataBlock As clDataBlock,
       strTemplateSQL As String,
       strID As String,
       Optional nBitVerwendung As Integer = 1,
       Optional nBitOptVerwendung As Integer = -1,
       Optional strProdukt As String = Nothing) As String
        Return CheckTemplate(
        oDataBlock.GetDataEngine(),
        strTemplateSQL,
        strID,
        nBitVerwendung,
        nBitOptVerwendung,
        strProdukt)
    End Function

    ''' <summary>
    ''' Wraps the template through DBLayer.CheckTemplateStringBuilder and executes it with sample
    ''' parameters. It returns the query result as text, a message for an empty template, or "Error"
    ''' followed by the exception text. It never throws.
    ''' </summary>
    Public Shared Function CheckTemplate(
Engine As clDataEngine,
strTemplateSQL As String,
strID As String,
Optional nBitVerwendung As Integer = 1,
Optional nBitOptVerwendung As Integer = -1,
Optional strProdukt As String = Nothing) As String

        Dim sbTmp As StringBuilder = DBLayer.CheckTemplateStringBuilder(New StringBuilder, strTemplateSQL)
        Dim strSQL As String = sbTmp.ToString

        Try
            If IsEmpty(mdToolsPrivate.Trim(strTemplateSQL)) Then
                Return "Die Adressmusterdefinition darf nicht leer sein. Fehler in " & strID
            Else
                Return MakeText(Engine.ExecLayer.ExecuteScalarThrowingErrors(strSQL,
                                                                    New DbParameter() {
                                                                DBLayer.NewParameter("ID", strID),
                                                                DBLayer.NewParameter("Verwendung", nBitVerwendung),
                                                                DBLayer.NewParameter("VerwendungOpt", nBitOptVerwendung),
                                                                DBLayer.NewParameter("MaskVerwendung", CInt(Math.Pow(2, nBitVerwendung))),
                                                                DBLayer.NewParameter("MaskVerwendungOpt", CInt(Math.Pow(2, nBitOptVerwendung))),
                                                                DBLayer.NewParameter("Produkt", If(strProdukt, DBNull.Value)),
                                                                DBLayer.NewParameter("VertragsNr", DBNull.Value),
                                                                DBLayer.NewParameter("Reserved", DBNull.Value)}))
            End If

        Catch ex As Exception
            Return "Error" & vbCrLf & ex.ToString
        End Try

    End Function

    ''' <summary>
    ''' Evaluates a named pattern for an ID through the server function GetAdressePR; UpdateUDF
    ''' calls it with cstrVersionName to read the stored hash.
    ''' </summary>
    Public Shared Function GetAdresse(
        Engine As clDataEngine,
        strMuster As String,
        strID As String,
        Optional nVerwendungBitNo As Integer = 1,
        Optional nVerwendungOptionalBitNo As Integer = -1,
        Optional strProdukt As String = Nothing,
        Optional strVertragsNr As String = Nothing) As String

        Dim strSQL As String = "SELECT dbo.GetAdressePR(@Muster, @ID, @Verwendung, @VerwendungOpt, @Produkt, NULL)"

        Return MakeText(Engine.ExecLayer.ExecuteScalar(strSQL,
                                                       New DbParameter() {
                                                            DBLayer.NewParameter("Muster", strMuster),
                                                            DBLayer.NewParameter("ID", strID),
                                                            DBLayer.NewParameter("Verwendung", nVerwendungBitNo),
                                                            DBLayer.NewParameter("VerwendungOpt", nVerwendungOptionalBitNo),
                                                            DBLayer.NewParameter("Produkt", If(strProdukt, DBNull.Value)),
                                                            DBLayer.NewParameter("VertragsNr", If(strVertragsNr, DBNull.Value)),
                                                            DBLayer.NewParameter("Reserved", DBNull.Value)}))

    End Function

End Class

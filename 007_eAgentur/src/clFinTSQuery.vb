''' <summary>
''' Fetches account turnover, protocol files and bank receipts for the configured bank credentials
''' and imports them into the database. Credentials come from two sources: web settings of category
''' "BankCredentials", and account rows from GetAccountQuery whose FintsContactFile is set;
''' GetBankCredentials merges both lists. RunBankImport runs RunImport on a separate STA thread
''' while pumping UI messages. RunImport first fetches MT940 or CAMT data per credential, then runs
''' each SQL-only account's own query through ImportHelperSQL. DownloadBankProtocolls and
''' DownloadBankReceipts handle only non-FinTS credentials that have the matching flag, and write
''' the downloaded files through clArchiveStorage; several helpers show an error and return -1 on
''' failure.
''' </summary>
Public Class clFinTSQuery

  ''' <summary>
  ''' Returns True when GetAccountQuery finds at least one qualifying account row for the given
  ''' owners; RunBankImport uses it to decide between running the import and returning -1.
  ''' </summary>
  Public Shared Function CheckIfFinTSIsPossible(DataBlock As clDataBlock, arrOwners As String()) As Boolean
    ' create void payments path if not exists to prevent error on fints connection
    Call mdTools.CheckPath(mdGlobals.Settings.DBProps.PaymentPath.FixedPathValue & "Konten" & "\")
    ' The full account query is run and only its row count is used; a Nothing or empty owner array
    ' leaves out the owner filter, so accounts of every owner count.
    Dim strSQL As String = GetAccountQuery(arrOwners).GetSQL()
    Dim oAccounts As DataTable = DataBlock.GetDataEngine().GetDataTableFromQuery(strSQL)
    Return oAccounts.Rows.Count > 0
  End Function

  ''' <summary>
  ''' Returns the summed result of RunImport, or -1 without any message when no account qualifies;
  ''' when no mandator list is passed, the rights manager supplies the allowed accounting owners.
  ''' </summary>
  Public Shared Function RunBankImport(Datablock As clDataBlock, parent As mdGlobals.clFormWrapper, Optional arrAllowedAccountingMandators As String() = Nothing) As Integer
    Dim MyThreadResult As clPrintJob.ThreadAsyncResult
    Dim nResults As Integer = 0
    Dim arrAllowed As String() = arrAllowedAccountingMandators

    If arrAllowed Is Nothing Then arrAllowed = mdGlobals.RightsManager.GetAllowedAccountingOwners(Datablock, Nothing)
    ' The progress window lives for the whole wait loop and is handed to the worker thread, so it
    ' is disposed only after that loop ends.
    Using oProgress As New clProgressCallback(1, parent)
      If CheckIfFinTSIsPossible(Datablock, arrAllowed) Then
        MyThreadResult = New clPrintJob.ThreadAsyncResult
        ' The worker writes its result into the captured nResults variable, which is read after
        ' the wait loop; exceptions are caught and shown inside the thread, so the caller never
        ' sees them.
        MyThreadResult.thread = New System.Threading.Thread(Sub()
                                                              Try
                                                                Using mdHourglass.SetHourglass
                                                                  nResults += RunImport(Datablock, oProgress, arrAllowed)
                                                                End Using
                                                              Catch ex As Exception
                                                                mdTools.ShowError(ex)
                                                              End Try
                                                            End Sub)
        ' The apartment state must be set before Start, because a started thread no longer accepts
        ' a new apartment state in .NET.
        MyThreadResult.thread.SetApartmentState(System.Threading.ApartmentState.STA)
        MyThreadResult.thread.Start()

        ' Polling every 100 ms with DoEvents keeps the calling UI thread processing messages, for
        ' example progress updates, while the import runs; the loop ends only once IsCompleted
        ' returns True.
        While Not MyThreadResult.IsCompleted        'wait until the import thread is ready . 
          System.Threading.Thread.Sleep(100)
          Application.DoEvents()
        End While

        ' If RunImport returned -1, nResults becomes 0 + (-1) = -1; if the thread failed before
        ' adding anything, 0 is returned.
        Return nResults
      Else
        Return -1
      End If
    End Using
  End Function

  ''' <summary>
  ''' Returns the accounting mandator tables for which the current user has at least one qualifying
  ''' account; for each table known to the table map, the account query for its allowed owners is
  ''' turned into a count.
  ''' </summary>
  Public Shared Function GetPossibleAccountingTargetTablesForBankImport(oDataBlock As clDataBlock) As List(Of String)
    Dim arrReviewKeys As New List(Of String)
    For Each strTable As String In mdGlobals.TableMap.AccountingMandatorTables
      If mdGlobals.TableMap.ContainsKey(strTable) Then
        Dim arrOwners() As String
        arrOwners = mdGlobals.RightsManager.GetAllowedAccountingOwners(oDataBlock, strTable)
        ' Tables with no allowed owners are skipped, because GetAccountQuery would otherwise drop
        ' the owner filter and count the accounts of every owner.
        If arrOwners IsNot Nothing AndAlso arrOwners.Length > 0 Then
          Dim oAccountQuery As clSQLQueryNew = GetAccountQuery(arrOwners)
          ' Clearing the BT column list added by GetAccountQuery leaves a single DOMCount field,
          ' so GetIntFromQuery receives one number.
          oAccountQuery.Fields.Clear()
          oAccountQuery.Fields.Add(New clSQLQueryNew.clGroupFunctionField("61000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
          If oDataBlock.GetDataEngine().GetIntFromQuery(oAccountQuery) > 0 Then
            arrReviewKeys.Add(strTable)
          End If
        End If
      End If
    Next
    Return arrReviewKeys
  End Function

  ''' <summary>
  ''' Builds the query for accounts usable in a bank import: BT rows left-joined to KV, where at
  ''' least one of 61808, 61815 or the joined B2812 is filled, optionally limited to the given
  ''' owners.
  ''' </summary>
  Private Shared Function GetAccountQuery(arrOwners As String()) As clSQLQueryNew
    Dim oSQLQuery As New clSQLQueryNew(eAgentur.xtbl.BT.Table)
    With oSQLQuery
      ' Only joined rows with a non-empty B2812 take part, because that condition sits in the join
      ' filter; BT rows without such a partner still appear, with empty KV columns.
      .From.AddTable(eAgentur.xtbl.KV.Table, mdPublicEnums.JOIN_TYPE.LEFT_JOIN, New mdFieldmap.JoinMapEntry("61", "B2", "613B2", "B2000", "61724", "B2999", Nothing, True, False, False, True, True, False))
      .From.Joins("B2").JoinFilter.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("B2812"))
      ' The filter is created with AND and then switched to OR, so its parts are alternatives:
      ' filling any one of the listed fields qualifies an account.
      Dim oFilter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
      oFilter.Logic = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR
      ' 61808 is used only when the field map knows it, so databases without that field still get
      ' a valid query.
      If mdGlobals.FieldMap.ContainsKey("61808") Then
        oFilter.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("61808"))
      End If
      oFilter.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("61815"))
      oFilter.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("B2812"))
      .Where.Parts.Add(oFilter)
      ' A Nothing or empty owner array adds no owner condition at all rather than matching
      ' nothing.
      If arrOwners IsNot Nothing AndAlso arrOwners.Length > 0 Then
        .Where.Parts.Add(New clSQLQueryNew.clConditionIn("61999", arrOwners))
      End If
      ' Only BT columns are selected; the KV join serves filtering only, which lets callers wrap
      ' each row as clFondsTransactionType.
      .Fields.AddRange(eAgentur.xtbl.BT.Table.Fields)
    End With
    Return oSQLQuery
  End Function

  ''' <summary>
  ''' Selects the BT accounts that RunImport handles through ImportHelperSQL: 61815 filled while
  ''' 613B2 and, when the field exists, 61808 are empty; unlike GetAccountQuery, all parts are
  ''' combined with AND.
  ''' </summary>
  Private Shared Function GetAccountFintSSQLQuery(arrOwners As String()) As clSQLQueryNew
    Dim oSQLQuery As New clSQLQueryNew(eAgentur.xtbl.BT.Table)
    With oSQLQuery
      .Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("61815"))
      .Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("613B2"))
      If mdGlobals.FieldMap.ContainsKey("61808") Then
        .Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("61808"))
      End If
      If arrOwners IsNot Nothing AndAlso arrOwners.Length > 0 Then
        .Where.Parts.Add(New clSQLQueryNew.clConditionIn("61999", arrOwners))
      End If
      .Fields.AddRange(eAgentur.xtbl.BT.Table.Fields)
    End With
    Return oSQLQuery
  End Function

  ''' <summary>
  ''' Imports all bank data for the given owners: first one bank fetch per credential, then one user
  ''' SQL per SQL-only account; returns the summed counts, or -1 after an error message when no
  ''' credential exists.
  ''' </summary>
  Public Shared Function RunImport(DataBlock As clDataBlock, oProgress As clProgressCallback, arrOwners As String()) As Integer

    Dim arrBankingCredentials As List(Of clFinTSSession.clBankingCredential) = GetBankCredentials(DataBlock, arrOwners)
    ' With no credentials, the SQL-only accounts are not processed either; the message chosen
    ' depends on whether field 61808 exists in this database.
    If arrBankingCredentials.Count = 0 Then
      If mdGlobals.FieldMap.ContainsKey("61808") Then
        mdTools.ShowError(mdGlobals._T("Die Konfiguration für die FinTS/EBICS-Schnittstelle ist bei keinem Buchungsschlüssel eingetragen. Außerdem ist kein Bankzugang in den API-Einstellungen hinterlegt."))
      Else
        mdTools.ShowError(mdGlobals._T("Es sind in den API-Einstellungen keine Zugangsdaten zu FinTS und Ebics hinterlegt."))
      End If
      Return -1
    Else
      Dim oFinTsSQLQuery As clSQLQueryNew = GetAccountFintSSQLQuery(arrOwners)
      Dim arrFinTsAccounts As List(Of clFondsTransactionType) = oFinTsSQLQuery.GetRows(Of clFondsTransactionType)(DataBlock, Function(db, rd) New clFondsTransactionType(db, rd))
      Dim nResult As Integer = 0
      ' Each credential and each SQL account is one progress step, for example 2 credentials and 3
      ' accounts give a maximum of 5; both loops increment by 1.
      oProgress.ProgressMax = arrBankingCredentials.Count + arrFinTsAccounts.Count
      oProgress.Message = mdGlobals._T("Kontorundruf")

      For Each oCredential As clFinTSSession.clBankingCredential In arrBankingCredentials
        oProgress.SubMessage = oCredential.Name
        ' Credentials without a setting file are not fetched but still advance the progress bar.
        If mdTools.IsNotEmpty(oCredential.SettingFile) Then
          Dim dImportFromDate As Date? = Nothing
          ' The default start date comes from the ImportSTAFromDate setting in yyyyMMdd format; a
          ' value in any other format makes ParseExact throw, which leaves RunImport.
          dImportFromDate = Date.ParseExact(mdTypes.MakeText(mdGlobals.Settings.DBProps.ImportSTAFromDate.Value), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat)
          ' Unless the debug flag is set, the start date is replaced by one derived from already
          ' imported IB rows; with the flag set, the setting date stays.
          If Not mdTools.IsDebugFlagTrue("DISABLE_96460_QUERY_EBICS_FROM_DATE_FROM_IB_DATA", False) Then
            ' first get max date in IB of fondsid and kontonr
            Dim oGetMaxDateOfEbicsImportQuery As New clSQLQueryNew(eAgentur.xtbl.IB.Table)
            oGetMaxDateOfEbicsImportQuery.Fields.Add(New clSQLQueryNew.clGroupFunctionField("68803", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMMax))
            ' One AND pair of 68661 = Key and 68999 = Owner is added per transaction type of the
            ' credential, and the pairs are combined with OR, so the maximum covers all accounts
            ' of this credential.
            Dim oFilter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)

            For Each oTransactionType As clFondsTransactionType In oCredential.TransactionTypes
              Dim oAndFilter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
              oAndFilter.AddSimplePart("68661", oTransactionType.Key)
              oAndFilter.AddSimplePart("68999", oTransactionType.Owner)
              oFilter.Parts.Add(oAndFilter)
            Next

            oGetMaxDateOfEbicsImportQuery.Where.Parts.Add(oFilter)
            oGetMaxDateOfEbicsImportQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("68800"))

            oGetMaxDateOfEbicsImportQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("68668"))

            ' The maximum of 68803 over matching IB rows with 68800 filled and 68668 empty; when
            ' no value comes back, the setting date from above remains.
            Dim DMax As Object = DataBlock.GetDataEngine().GetValueFromQuery(oGetMaxDateOfEbicsImportQuery, False, Nothing, True)

            If DMax IsNot Nothing Then
              ' The start date is moved 5 back with ShiftDate, so the fetch overlaps the last
              ' imported period instead of starting exactly at it.
              dImportFromDate = mdDate.ShiftDate(mdTypes.MakeDate(DMax), -5)
            End If
          End If

          ' A failed fetch returns -1 and lowers the total, for example 10 imported rows plus one
          ' failure give 9.
          nResult += ImportHelperFintTS(DataBlock, oCredential, dImportFromDate)
        End If
        oProgress.IncrementQuick(1)
        ' Cancellation is checked after the increment; the SQL loop below checks again first, so
        ' it is then skipped as well.
        If oProgress.UserTerminated Then
          Exit For
        End If
      Next
      oProgress.Message = mdGlobals._T("Kontorundruf - erstelle Daten aus FinTS SQL")
      For Each oFintsTransactionType As clFondsTransactionType In arrFinTsAccounts
        If oProgress.UserTerminated Then
          Exit For
        End If
        oProgress.IncrementQuick(1)
        oProgress.SubMessage = oFintsTransactionType.Owner & " " & oFintsTransactionType.Key
        nResult += ImportHelperSQL(DataBlock, oFintsTransactionType)
      Next

      oProgress.Done(True)

      Return nResult
    End If
  End Function

  ''' <summary>
  ''' Fetches protocol files for each non-FinTS credential whose DownloadProtocolls flag is set, and
  ''' sums the helper results, including any -1 from failed credentials.
  ''' </summary>
  Public Shared Function DownloadBankProtocolls(DataBlock As clDataBlock, oProgress As clProgressCallback, arrOwners As String(), Optional dLastTurnOver As Date? = Nothing) As Integer
    Dim arrBankingCredentials As List(Of clFinTSSession.clBankingCredential) = GetBankCredentials(DataBlock, arrOwners)
    Dim nResult As Integer = 0
    For Each oCredential As clFinTSSession.clBankingCredential In arrBankingCredentials
      If oCredential.DownloadProtocolls AndAlso oCredential.IsFinTS = False Then
        nResult += ImportHelperProtocolls(DataBlock, oCredential, dLastTurnOver)
      End If
    Next
    Return nResult
  End Function

  ''' <summary>
  ''' Fetches bank receipts for each non-FinTS credential whose DownloadBankReceipts flag is set;
  ''' failed credentials add -1 to the sum.
  ''' </summary>
  Public Shared Function DownloadBankReceipts(DataBlock As clDataBlock, oProgress As clProgressCallback, arrOwners As String(), Optional dLastTurnOver As Date? = Nothing) As Integer
    Dim arrBankingCredentials As List(Of clFinTSSession.clBankingCredential) = GetBankCredentials(DataBlock, arrOwners)
    Dim nResult As Integer = 0
    For Each oCredential As clFinTSSession.clBankingCredential In arrBankingCredentials
      If oCredential.DownloadBankReceipts AndAlso oCredential.IsFinTS = False Then
        nResult += ImportHelperBankReceipts(DataBlock, oCredential, dLastTurnOver)
      End If
    Next
    Return nResult
  End Function

  ''' <summary>
  ''' Credentials from the API settings come first, followed by those from account rows; duplicates
  ''' are not removed, and this order is the processing order in RunImport.
  ''' </summary>
  Public Shared Function GetBankCredentials(oDataBlock As clDataBlock, arrOwners() As String) As List(Of clFinTSSession.clBankingCredential)
    Dim arrFinTsAccounts As New List(Of clFinTSSession.clBankingCredential)
    arrFinTsAccounts.AddRange(GetBankingCredentialsFromAPISettings(oDataBlock))
    arrFinTsAccounts.AddRange(GetBankingCredentialsFromTransactionTypes(oDataBlock, arrOwners))
    Return arrFinTsAccounts
  End Function

  ''' <summary>
  ''' Turns each "BankCredentials" web setting into a credential and drops those without transaction
  ''' types; FinTS credentials are split into one credential per transaction type, others stay
  ''' whole.
  ''' </summary>
  Private Shared Function GetBankingCredentialsFromAPISettings(DataBlock As clDataBlock) As List(Of clFinTSSession.clBankingCredential)
    Dim arrReturn As New List(Of clFinTSSession.clBankingCredential)
    Dim arrBankingCredentials As List(Of clSettings.clWebSetting) = clSettings.clWebSettings.GetWebSettingsOfCategory("BankCredentials")
    If arrBankingCredentials.Count = 0 Then Return arrReturn
    For Each oSetting As clSettings.clWebSetting In arrBankingCredentials
      Dim oCredential As New clFinTSSession.clBankingCredential(DataBlock, oSetting)
      If oCredential.HasTransactionTypes Then
        If oCredential.IsFinTS Then
          arrReturn.AddRange(oCredential.ToSingleCredentialsPerTransactionType())
        Else
          arrReturn.Add(oCredential)
        End If
      End If
    Next
    Return arrReturn
  End Function

  ''' <summary>
  ''' Wraps each row of the account query as a transaction type under table prefix "61" and keeps
  ''' only rows with a FintsContactFile, each becoming its own credential.
  ''' </summary>
  Private Shared Function GetBankingCredentialsFromTransactionTypes(oDataBlock As clDataBlock, arrOwners() As String) As List(Of clFinTSSession.clBankingCredential)
    Dim arrReturn As New List(Of clFinTSSession.clBankingCredential)
    Dim dtAccounts As DataTable = oDataBlock.GetDataEngine().GetDataTableFromQuery(GetAccountQuery(arrOwners).GetSQL())
    For Each drAccount As DataRow In dtAccounts.Rows
      Dim oFondsTransactionType As New clFondsTransactionType(oDataBlock, New clRowData("61", drAccount))
      If mdTools.IsNotEmpty(oFondsTransactionType.FintsContactFile) Then
        arrReturn.Add(New clFinTSSession.clBankingCredential(oDataBlock, oFondsTransactionType))
      End If
    Next
    Return arrReturn
  End Function

  ''' <summary>
  ''' Runs the account's own SQL, after user parameters are resolved, and imports the result rows
  ''' into IB; returns the CountAdd value of the rights object after the import.
  ''' </summary>
  Private Shared Function ImportHelperSQL(DataBlock As clDataBlock, oAccount As clFondsTransactionType) As Integer
    Dim strSQL As String = mdReport.ParseUserParameters(DataBlock, New clVBA(DataBlock, "ImportHelperSQL"), oAccount.FintsSQL)
    Dim dt As DataTable = DataBlock.GetDataEngine().GetDataTableFromQuery(strSQL)

    Dim dTargetTables As New Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights)
    Dim oRightsBT As New clImport.clImportRights(True, False)
    dTargetTables.Add(eAgentur.xtbl.IB.Table, oRightsBT)
    ' Missing target columns are added so the loop below can fill them; existing ones are
    ' overwritten there anyway, so each row is tied to this account's Key and Owner.
    If Not dt.Columns.Contains("IB_Buchungskonto") Then dt.Columns.Add("IB_Buchungskonto", GetType(String))
    If Not dt.Columns.Contains("IB_FondsID") Then dt.Columns.Add("IB_FondsID", GetType(String))
    If Not dt.Columns.Contains("IB_Owner") Then dt.Columns.Add("IB_Owner", GetType(String))
    For Each dr As DataRow In dt.Rows
      dr("IB_Buchungskonto") = oAccount.Key
      dr("IB_FondsID") = oAccount.Owner
      dr("IB_Owner") = oAccount.Owner
    Next
    ' Columns are mapped automatically from the data table's column names, and the import gets its
    ' own progress callback instead of the caller's.
    clImport.ImportData(DataBlock, dTargetTables, dt, clImport.AutoAssignColumns(DataBlock, dt), New clProgressCallback(1), oAccount.Owner, False)
    Return oRightsBT.CountAdd
  End Function

  ''' <summary>
  ''' Opens a session for the credential and fetches CAMT or MT940 data depending on FetchCamt;
  ''' returns 0 when the session is not checked or nothing comes back, and -1 after showing the
  ''' error on any exception.
  ''' </summary>
  Private Shared Function ImportHelperFintTS(DataBlock As clDataBlock, oSetting As clFinTSSession.clBankingCredential, dLastTurnOver As Date?) As Integer
    Try
      Dim oFinTS As New clFinTSSession(oSetting)
      If Not oFinTS.Checked Then Return 0

      Dim arrMT940 As Object = oFinTS.RunBankConnect(mdToolsPrivate.IIf(oSetting.FetchCamt, clFinTSSession.enTaskType.enFetchCAMT, clFinTSSession.enTaskType.enFetchMT940), Nothing, dLastTurnOver)
      If arrMT940 Is Nothing Then Return 0

      Return clImport.ImportMT940Data(DataBlock, arrMT940, oSetting.TransactionTypes)
    Catch ex As Exception
      mdTools.ShowError(ex, mdGlobals._TF("Der Abruf der Kontodaten vom Bankzugang {0} ist fehlgeschlagen.", oSetting.Name))
      Return -1
    End Try
  End Function

  ''' <summary>
  ''' Downloads PTK and then HAC protocols; each has its own Try, so a failure in one is only logged
  ''' and the other still runs, for example 3 PTK files and a failed HAC download give 3.
  ''' </summary>
  Private Shared Function ImportHelperProtocolls(oDataBlock As clDataBlock, oSetting As clFinTSSession.clBankingCredential, dLastTurnOver As Date?) As Integer
    Dim nReturn As Integer = 0
    Try
      Dim oFinTs As New clFinTSSession(oSetting)
      If Not oFinTs.Checked Then Return 0

      Try
        nReturn += ImportProtocollFile(oDataBlock, oFinTs.RunBankConnect(clFinTSSession.enTaskType.enFetchPTK, Nothing, dLastTurnOver), "PTK")
      Catch ex As Exception
        mdLogger.LogException("clFinTSQuery:ImportHelperProtocolls:DownloadPTK", ex)
      End Try

      Try
        nReturn += ImportProtocollFile(oDataBlock, oFinTs.RunBankConnect(clFinTSSession.enTaskType.enFetchHAC, Nothing, dLastTurnOver), "HAC")
      Catch ex As Exception
        mdLogger.LogException("clFinTSQuery:ImportHelperProtocolls:DownloadHAC", ex)
      End Try

      Return nReturn
    Catch ex As Exception
      mdTools.ShowError(ex, mdGlobals._TF("Der Abruf der Protokolle vom Bankzugang {0} ist fehlgeschlagen.", oSetting.Name))
      Return -1
    End Try
  End Function

  ''' <summary>
  ''' Stores each file of a downloaded protocol payload as an FI record targeting table 6J and
  ''' returns the number saved; a Nothing payload gives 0.
  ''' </summary>
  Private Shared Function ImportProtocollFile(oDataBlock As clDataBlock, arrData As Object, strType As String) As Integer
    Dim nReturn As Integer = 0
    If arrData Is Nothing Then Return 0
    ' A payload that is not a byte array throws; ImportHelperProtocolls catches this in the inner
    ' block for the type and logs it.
    If TypeOf arrData IsNot Byte() Then Throw New ArgumentException(mdGlobals._TF("clFinTSQuery:ImportHelperProtocolls:Download{0}: Return data is not a byte array", strType))

    Dim oZipContents As Dictionary(Of String, Byte())
    ' When the payload cannot be read as a zip, the whole byte array is stored as one file named
    ' HAC_ plus the current timestamp.
    Try
      oZipContents = mdZipUnZip.GetZipContents(New System.IO.MemoryStream(DirectCast(arrData, Byte())))
    Catch ex As Exception
      oZipContents = New Dictionary(Of String, Byte())
      oZipContents.Add($"HAC_{DateTime.Now:yyyyMMdd_HHmmss}.xml", DirectCast(arrData, Byte()))
    End Try

    For Each pair As KeyValuePair(Of String, Byte()) In oZipContents
      ' Each entry gets a new FI row with an autocounter id, so repeated downloads create new
      ' records rather than updating old ones.
      Dim oFile As clFile = New clFile(oDataBlock, oDataBlock.GetNewRowWithAutocounter(eAgentur.xtbl.FI.Table))
      oFile.DMSType = "PaymentFileProtocoll" & strType
      oFile.Inbound = True
      Dim oFileName As New clFileName(pair.Key)
      oFile.Designation = oFileName.FileName
      oFile.FileType = oFileName.Extension
      ' On a real file system the file goes to PaymentPath\<type>\<today>\<entry name>, but only
      ' if the folder check passes and the entry name resolves inside that folder; otherwise the
      ' storage's own final file name is used.
      If clArchiveStorage.GetArchiveStorageProvider(mdPublicEnums.enArchiveStorageTarget.Payment).IsRealFilesystem Then
        Dim strProtocollFolder As String = mdGlobals.Settings.DBProps.PaymentPath.FixedPathValue & $"{strType}\{DateTime.Today:yyyyMMdd}"
        If mdTools.CheckPath(strProtocollFolder) AndAlso IsPathInsideFolder(strProtocollFolder, strProtocollFolder & $"\{pair.Key}") Then
          oFile.File = mdTools.MakePaymentPath(mdGlobals.Settings.DBProps.PaymentPath.FixedPathValue & $"{strType}\{DateTime.Today:yyyyMMdd}\{pair.Key}")
        Else
          oFile.File = clArchiveStorage.FormatFinalStorageFileName(oFile.Identifier, oFileName.Extension, oFileName.FileName)
        End If
      Else
        oFile.File = clArchiveStorage.FormatFinalStorageFileName(oFile.Identifier, oFileName.Extension, oFileName.FileName)
      End If

      ' The bytes are written before Save, so a failing write throws before the FI record is
      ' stored.
      clArchiveStorage.WriteAllBytes(oFile.File, pair.Value)
      oFile.TargetTable = "6J"

      ' For HAC files, the first OrgnlMsgId element in the XML is read, and the file is linked to
      ' a ZV row when that value points to an existing one.
      If strType = "HAC" Then
        ' maybe asociate file with zahlung
        Dim strText = System.Text.Encoding.UTF8.GetString(pair.Value)
        Dim oSettings As New System.Xml.XmlReaderSettings
        With oSettings
          .IgnoreWhitespace = True
        End With
        mdTracer.TraceDebug($"HACParse Entry {pair.Key}")
        Dim strKey As String = String.Empty
        Using reader As System.Xml.XmlReader = System.Xml.XmlReader.Create(New IO.MemoryStream(pair.Value), oSettings)
          reader.MoveToContent()

          ' Non-element nodes are skipped, and the loop stops at the first OrgnlMsgId element; if
          ' none exists, strKey stays empty and no link is made.
          While Not reader.EOF
            If reader.NodeType <> System.Xml.XmlNodeType.Element Then
              reader.Read()
              Continue While
            End If
            Dim strElementName As String = reader.Name
            Select Case strElementName
              Case "OrgnlMsgId"
                strKey = reader.ReadElementContentAsString()
                Exit While
            End Select
            reader.Read()
          End While
        End Using
        ' A key like "6JAB+123" becomes header "AB" and data "123": the "6J" prefix is dropped and
        ' the rest is split at the first '+'.
        If strKey.StartsWith("6J") AndAlso strKey.Contains("+"c) Then
          strKey = strKey.Substring(2)
          Dim zvHeader = strKey.Substring(0, strKey.IndexOf("+"c))
          Dim zvData = strKey.Substring(strKey.IndexOf("+"c) + 1)

          Dim idZv As New clRowIdentifier(zvHeader, zvData, eAgentur.xtbl.ZV.Table)
          ' The link is set only when that ZV row exists, so keys that cannot be resolved leave
          ' the file without a target.
          If oDataBlock.GetDataEngine().CheckIDExists(idZv) Then
            oFile.Target = idZv
          End If
        End If
      End If

      oFile.Save(oDataBlock)
      nReturn += 1
    Next

    Return nReturn
  End Function

  ''' <summary>
  ''' Checks that strFile resolves to a path under strFolder. Both paths are normalised with
  ''' GetFullPath, and a separator is appended so that "C:\a\b" does not match "C:\a\bc\x". The
  ''' comparison ignores case, and any exception, such as invalid path characters, gives False.
  ''' </summary>
  Private Shared Function IsPathInsideFolder(strFolder As String, strFile As String) As Boolean
    Try
      Dim strBase As String = System.IO.Path.GetFullPath(strFolder).TrimEnd("\"c, "/"c) & System.IO.Path.DirectorySeparatorChar
      Return System.IO.Path.GetFullPath(strFile).StartsWith(strBase, StringComparison.OrdinalIgnoreCase)
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Fetches BKA receipts as a zip and files each receipt under the ledger accounts found for it,
  ''' either as an archived event or as a receipt record, skipping receipts already present; -1
  ''' after a shown error.
  ''' </summary>
  Private Shared Function ImportHelperBankReceipts(oDataBlock As clDataBlock, oSetting As clFinTSSession.clBankingCredential, dLastTurnOver As Date?) As Integer
    Dim nReturn As Integer = 0
    Try
      Dim oFinTs As New clFinTSSession(oSetting)
      If Not oFinTs.Checked Then Return 0

      Dim arrReceipts As Object = oFinTs.RunBankConnect(clFinTSSession.enTaskType.enFetchBKA, Nothing, dLastTurnOver)

      ' A result that is not a byte array is ignored, so no receipts are processed for this
      ' credential.
      If TypeOf arrReceipts Is Byte() Then
        Dim oReceipts As Dictionary(Of String, Byte()) = mdZipUnZip.GetZipContents(New System.IO.MemoryStream(DirectCast(arrReceipts, Byte())))

        For Each oReceipt As KeyValuePair(Of String, Byte()) In oReceipts
          Dim oEventArgs As New mdBaseScripts.clGetLedgerAccountsFromBKAFileNameEventArgs(oReceipt.Key)
          Dim tmpReceiptDate As Date?
          'a received BKA file name might be 2021-08-16_BKA_88888888_00_02928162_89d5efc0-a50b-488c-889f-7bce942989b1.pdf
          Dim regex As New Text.RegularExpressions.Regex("(\d{4}-\d{2}-\d{2})_BKA_([A-Z0-9]*)_([a-zA-Z0-9]{3})_(.*)\.")
          Dim m As System.Text.RegularExpressions.Match = regex.Match(oReceipt.Key)
          If m.Success Then
            'we could extract document date, sender bic, bank identifier code (at receipt time unknown) and receipt number
            'so we can try to get finTS protocoll defined target events for bank ledger accounts for report parameterisation
            Dim dc = m.Groups(1).Value
            Dim senderBIC = m.Groups(2).Value
            Dim bankIdentifierCode = m.Groups(3).Value
            Dim receiptNumber = m.Groups(4).Value

            ' Digits that pass the pattern but form no valid date make ParseExact throw, which
            ' ends this whole credential in the outer Catch.
            Dim tmpDate As Date = Date.ParseExact(dc, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
            tmpReceiptDate = tmpDate.Date

            oEventArgs.ReceiptDate = tmpReceiptDate
            oEventArgs.ReceiptNumber = receiptNumber

            ' Ledger accounts are the distinct KV rows joined to BT rows whose B2812 has the fixed
            ' text and whose B2802 and B2809 match the two codes from the file name.
            Dim oQuery As New clSQLQueryNew(eAgentur.xtbl.KV.Table)
            oQuery.Fields.AddRange({"61000",
                                "61999"})
            oQuery.From.AddTable(eAgentur.xtbl.BT.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN, New mdFieldmap.JoinMapEntry("B2", "61", "B2000", "613B2", "B2999", "61724", Nothing, True, False, False, False, False, False))
            oQuery.Where.AddSimplePart("B2812", "EBIC Testzugang")
            oQuery.Where.AddSimplePart("B2802", senderBIC)
            oQuery.Where.AddSimplePart("B2809", bankIdentifierCode)
            oQuery.Distinct = True
            For Each receiver As clRowData In oQuery.GetRowDataList(oDataBlock)
              oEventArgs.LedgerAccounts.Add(receiver.Identifier)
            Next
          End If
          'give the events a chance to add ledger accounts for the report
          mdGlobals.DataChangeEventMgr.eAgenturEvent(oDataBlock, clDataChangeEventMgr.enAction.enGetLedgerAccountsFromBKAFileName, New Object() {oEventArgs})
          ' Receipts are imported only when ledger accounts exist and a receipt date is set;
          ' otherwise the log message depends on whether the file name gave a date.
          If oEventArgs.LedgerAccounts IsNot Nothing AndAlso oEventArgs.ReceiptDate.HasValue Then
            Dim tmpFileName As New clFileName(oReceipt.Key)
            For Each receiver As clRowIdentifier In oEventArgs.LedgerAccounts
              ' With central events, a duplicate is an existing event of type "Beleg" for the
              ' mandator with the same date and file name, and with the same receipt number when
              ' one is known.
              If mdGlobals.Settings.DBProps.UseCentralEvents.Value Then
                Dim mandantenId As New clRowIdentifier(receiver.Owner, eAgentur.xtbl.MN.Table)
                Dim oCheckEventExistsQuery As New clSQLQueryNew(eAgentur.xtbl.ER.Table)
                oCheckEventExistsQuery.From.AddTable(eAgentur.xtbl.EE.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                oCheckEventExistsQuery.From.AddTable(eAgentur.xtbl.FI.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                oCheckEventExistsQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(mandantenId, "7L801", "7L802", "7L800"))
                oCheckEventExistsQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("7K67K"))
                oCheckEventExistsQuery.Where.AddSimplePart("7K800", "Beleg")
                oCheckEventExistsQuery.Where.AddSimplePart("7K806", tmpReceiptDate.Value)
                oCheckEventExistsQuery.Where.AddSimplePart("7Q806", "Beleg")
                oCheckEventExistsQuery.Where.AddSimplePart("7Q800", tmpFileName.FileName)
                oCheckEventExistsQuery.Where.AddSimplePart("7Q813", tmpFileName.FileName)
                If mdTools.IsNotEmpty(oEventArgs.ReceiptNumber) Then
                  oCheckEventExistsQuery.Where.AddSimplePart("7Q815", oEventArgs.ReceiptNumber)
                End If
                oCheckEventExistsQuery.Fields.Add(New clSQLQueryNew.clGroupFunctionField("7L000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
                Dim nCount As Integer = oDataBlock.GetDataEngine().GetIntFromQuery(oCheckEventExistsQuery)
                ' Only when no matching event exists are the bytes written and the event archived
                ' with the receipt as its primary file, targeting the ledger account.
                If nCount = 0 Then
                  Dim oEventFileSearchQuery As New clSQLQueryNew(eAgentur.xtbl.FI.Table)
                  oEventFileSearchQuery.Where.AddSimplePart("7Q800", tmpFileName.FileName)
                  Dim oArchiveManager As New clArchiveManager(oDataBlock, mandantenId)
                  oArchiveManager.EventType = "Beleg"
                  oArchiveManager.StartDate = tmpReceiptDate.Value
                  oArchiveManager.Subject = tmpFileName.FileName
                  oArchiveManager.PrimaryFile.Designation = tmpFileName.FileName
                  oArchiveManager.PrimaryFile.SequenceID = tmpFileName.FileName
                  oArchiveManager.PrimaryFile.DMSType = "Beleg"
                  oArchiveManager.PrimaryFile.Target = receiver
                  oArchiveManager.PrimaryFile.DocumentNr = oEventArgs.ReceiptNumber
                  Dim FileName As String = clReceipt.GetFileName(String.Empty, tmpFileName.Extension, String.Empty, tmpFileName.FileName, oArchiveManager.PrimaryFile.Identifier)
                  clArchiveStorage.WriteAllBytes(FileName, oReceipt.Value)
                  oArchiveManager.PrimaryFile.File = mdTools.MakeReceiptPath(FileName)
                  oArchiveManager.Archive()
                Else
                  mdTracer.TraceInfo($"BKA import skip importing {oReceipt.Key} because receipt is already imported")
                End If
              Else
                ' Without central events, the receipt is filed under the PR row identified by the
                ' owner; if that row is missing, only a log entry is written.
                Dim receipient As New clRowIdentifier(receiver.Owner, receiver.Owner, eAgentur.xtbl.PR.Table)
                If oDataBlock.GetDataEngine().CheckIDExists(receipient) Then
                  Dim oDocumentFinder As New clSQLQueryNew(eAgentur.xtbl.DO.Table)
                  oDocumentFinder.Where.AddSimplePart("55807", tmpFileName.FileName)
                  oDocumentFinder.Where.AddSimplePart("55811", tmpReceiptDate.Value)
                  oDocumentFinder.Where.AddSimplePart("55999", receipient.Owner)
                  If mdTools.IsNotEmpty(oEventArgs.ReceiptNumber) Then
                    oDocumentFinder.Where.AddSimplePart("55800", oEventArgs.ReceiptNumber)
                  End If
                  oDocumentFinder.Fields.Add(New clSQLQueryNew.clGroupFunctionField("55000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
                  Dim nCount As Integer = oDataBlock.GetDataEngine().GetIntFromQuery(oDocumentFinder)
                  ' A DO row with the same file name, date, owner and, when present, receipt
                  ' number counts as already imported.
                  If nCount = 0 Then
                    ' The new receipt row is created under the owner with an autocounter id; its
                    ' file name comes from the receipt itself before the bytes are written and the
                    ' record saved.
                    Dim oNewReceipt As New clReceipt(oDataBlock, oDataBlock.GetNewRowWithAutocounter(eAgentur.xtbl.PD.Table, receipient.Owner)) With {.DocumentDate = tmpReceiptDate,
                                                                                                                                                        .Subject = tmpFileName.FileName,
                                                                                                                                                        .AssociatedID = receipient.Owner,
                                                                                                                                                        .InternalKey = tmpFileName.FileName,
                                                                                                                                                        .DocumentNumber = oEventArgs.ReceiptNumber}
                    Dim FileName As String = oNewReceipt.GetFileName(tmpFileName.FileName, tmpFileName.Extension)
                    clArchiveStorage.WriteAllBytes(FileName, oReceipt.Value)
                    oNewReceipt.Datei = mdTools.MakeReceiptPath(FileName)
                    oNewReceipt.Save(oDataBlock)
                  Else
                    mdTracer.TraceInfo($"BKA import skip importing {oReceipt.Key} because receipt is already imported")
                  End If
                Else
                  mdLogger.LogInfo("clFinTSQuery:ImportHelperBankReceipts",
                                   $"BKA Import old event system no product for owner {receipient.Owner} of receipt {oReceipt.Key}")
                End If
              End If
            Next
          ElseIf tmpReceiptDate.HasValue Then
            mdLogger.LogInfo("clFinTSQuery:ImportHelperBankReceipts",
                             $"BKA Import cannot import {oReceipt.Key}")
          Else
            mdLogger.LogInfo("clFinTSQuery:ImportHelperBankReceipts",
                             $"BKA Import cannot import {oReceipt.Key} (document date cannot be extracted from filename)")
          End If
        Next
      End If

      Return nReturn
    Catch ex As Exception
      mdTools.ShowError(ex, mdGlobals._TF("Der Abruf der Kontoauszüge vom Bankzugang {0} ist fehlgeschlagen.", oSetting.Name))
      Return -1
    End Try
  End Function

End Class

' Runs bank data exchanges over FinTS or EBICS by starting an external command-line tool and
' collecting what it writes. The constructor takes a clBankingCredential, gets its PIN and contact
' file, and picks the access type from the contact file's root tag. For EBICS it also works out a
' key file, and it sets Checked only when every step succeeds. RunBankConnect then branches on
' Type: the FinTS path writes a helper executable from an embedded resource and passes positional
' arguments, while the EBICS path stages temporary copies of the contact and key files, builds an
' order-type command line and lets RunFinCmdExe turn the tool's output into a result. The nested
' clBankingCredential gathers the PIN, the contact and key file references and the linked
' accounts, either from a stored web setting or from a transaction type.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports System.ServiceModel.Security
Imports System.Xml

Imports eAgentur.Net.Tools

Imports mimevel
Imports mimevel.common.Exceptions

''' <summary>
''' Every failing step in the constructor shows a message and exits early, which leaves Checked
''' False and the remaining fields unset, so callers can test Checked before calling RunBankConnect.
''' </summary>
Public Class clFinTSSession

  ''' <summary>
  ''' Setting keys that clBankingCredential passes to GetSetting when it reads a credential from a
  ''' web setting or from an accounting group's credentials.
  ''' </summary>
  Public Const SettingCategory As String = "BankCredentials"
  Public Const SettingContactFile As String = "contactfile"
  Public Const SettingContactKeyFile As String = "contactkeyfile"
  Public Const SettingPin As String = "pin"
  ''' <summary>
  ''' The stored value is inverted when read: a true value for this key turns mbFetchCamt off.
  ''' </summary>
  Public Const SettingFetchMT940 As String = "fetchmt940"
  Public Const SettingDownloadProtocolls As String = "downloadProtocolls"
  Public Const SettingDownloadBankReceipts As String = "downloadBankReceipts"
  Public Const SettingVerificationOfPayee As String = "verificationOfPayee"

  Private Shared Tracer As New clTracer("clFinTSSession")

  ''' <summary>
  ''' Path of the contact file. The constructor may rewrite it to a path under the payment folder's
  ''' Konten subfolder when the stored name is not found as given.
  ''' </summary>
  Public CertificateFile As String
  ''' <summary>
  ''' Resolved key file location. It stays empty when no key file applies or when parsing the
  ''' contact XML throws, and RunBankConnectEbics only stages a temporary key copy when it is set.
  ''' </summary>
  Private KeyFile As String
  ''' <summary>
  ''' This is the literal SecurityMediumID text. RunBankConnectEbics searches for it verbatim inside
  ''' the element tags to swap in the temporary key path, so it must match the file text exactly.
  ''' </summary>
  Private KeyFileElementContent As String 'reference/name of KeyFile as part of .webcontact
  ''' <summary>
  ''' The PIN passed to the tools, as -pin and -contactpassword for EBICS and positionally for
  ''' FinTS. _RunExe masks it in the traced command line.
  ''' </summary>
  Public Password As String 'Nur zur übergangsweise Benutzung
  ''' <summary>
  ''' If the constructor exits before detection, this keeps the enum default, which is enFinTS
  ''' because that is the first member.
  ''' </summary>
  Public Type As enAccessType
  Public ToolName As String
  Public ToolPath As String
  Private mBankCredential As clBankingCredential
  Public Checked As Boolean = False

  ''' <summary>
  ''' The credential is read through its properties: Pin as stored, SettingFile resolved lazily, and
  ''' KeyFile used as a fallback for EBICS.
  ''' </summary>
  Public Sub New(oBankCredential As clBankingCredential)
    mBankCredential = oBankCredential
    Password = oBankCredential.Pin
    ' With no stored PIN the user is asked for one. Cancelling exits with Checked False, and an
    ' entered PIN is written back only to this credential object through its Pin setter.
    If IsEmpty(Password) Then
      If PasswordInputBox(Nothing, _T(""), _TF("Bitte geben Sie das Passwort für den Bankzugang {0} ein:", oBankCredential.Name),
                          Password) <> DialogResult.OK Then Exit Sub
      oBankCredential.Pin = Password
    End If
    CertificateFile = oBankCredential.SettingFile
    If IsEmpty(CertificateFile) Then
      ShowError(_TF("Der Abruf der Kontodaten für den Bankzugang {0} ist fehlgeschlagen da keine Bankdatei hinterlegt ist.", oBankCredential.Name))
      Exit Sub
    End If
    ' A contact file name that does not exist as given is tried relative to the payment folder.
    ' For example, "bank.xml" becomes "<PaymentPath>Konten\bank.xml".
    Dim strWorkPath As String = Settings.DBProps.PaymentPath.FixedPathValue & "Konten\"
    CheckPath(strWorkPath)
    If Not FileExist(CertificateFile) Then
      CertificateFile = Path.Combine(strWorkPath, CertificateFile)
    End If
    If Not FileExist(CertificateFile) Then
      ShowError(_TF("Der Abruf der Kontodaten für den Bankzugang {0} ist fehlgeschlagen da die Bankdatei {1} nicht gefunden wurde.", oBankCredential.Name, CertificateFile))
      Exit Sub
    End If
    ' Type detection is a case-insensitive substring test on the UTF-8 text. The FinTS tag is
    ' tested first, so a file containing both tags counts as FinTS.
    Dim strCertificateContent As String = System.Text.Encoding.UTF8.GetString(LoadFile(CertificateFile))
    If strCertificateContent.ContainsCI("<fincontact>") Then
      ToolName = "FinCmd.exe"
      ' RunBankConnectFinTS starts its own deployed executable and does not use ToolPath. Only the
      ' EBICS path launches ToolPath.
      ToolPath = CommandLine.ApplicationDir & Path.DirectorySeparatorChar & ToolName
      Type = enAccessType.enFinTS
    ElseIf strCertificateContent.ContainsCI("<ebicscontact>") Then
      ToolName = "EbicsCmd.exe"
      ToolPath = CommandLine.ApplicationDir & Path.DirectorySeparatorChar & ToolName
      Type = enAccessType.enEBICS
      ' Only the EBICS branch checks that the tool exists. In console-only mode no question is
      ' shown and the download goes ahead, while answering "Nein" (2000) in the dialog exits with
      ' Checked False.
      If Not FileExist(ToolPath) Then
        If Not ConsoleOnly AndAlso ShowInfo(GetRunningMainForm,
                                            _T(""),
                                            _TF("Das Programm {0} wurde nicht im {1}-Programmordner gefunden. Soll die Datei heruntergeladen werden?",
                                                ToolName, SoftwareName),
                                            Nothing,
                                            Nothing,
                                            New String() {_Option("Ja", 1000),
                                                          _Option("Nein", 2000)},
                                            TaskDialog.TaskDialogIcon.Information, False) = 2000 Then Exit Sub
        ' ToolName was set to EbicsCmd.exe just above, so in this branch the EbicsTools archive is
        ' requested.
        If ToolName = "EbicsCmd.exe" Then
          AutoUpdateOtherFile("EbicsTools.zip")
        ElseIf ToolName = "FinCmd.exe" Then
          AutoUpdateOtherFile("FinTsTools.zip")
        Else
          DownloadUpdateFile(ToolName, ToolPath)
        End If
      End If
      ' Any exception while parsing or resolving the key file is caught below and clears both key
      ' fields. The constructor then still reaches Checked = True without a key file. The Exit Sub
      ' after the missing-key message leaves through this Try without being caught.
      Try
        Dim xDocWebContact As New XmlDocument() ' Load the XML document
        xDocWebContact.LoadXml(strCertificateContent)

        'Select the node using XPath
        Dim xNode As Xml.XmlNode = xDocWebContact.SelectSingleNode(
          "/ebicsContact//SecurityMediumInfos//SecurityMedium/text()")

        ' Check if the node is not null before accessing its value
        If xNode IsNot Nothing AndAlso xNode.Value.StartsWith("01") Then
          ' A key file is looked up only when the SecurityMedium text starts with "01". Otherwise
          ' KeyFile and KeyFileElementContent stay empty.
          xNode = xDocWebContact.SelectSingleNode(
            "/ebicsContact//SecurityMediumInfos//SecurityMediumID/text()")
          If xNode IsNot Nothing AndAlso IsNotEmpty(xNode.Value) Then
            KeyFileElementContent = xNode.Value
            'First search as local physical file
            If FileExist(FixPath(xNode.Value)) Then
              ' KeyFile is set only when the storage provider is not the real filesystem or when
              ' FixPath changes the text. A plain filesystem path that is usable as written leaves
              ' KeyFile empty, so the contact file is passed on unchanged.
              If Not clArchiveStorage.GetStorageSpec(KeyFileElementContent).StorageProvider.IsRealFilesystem OrElse
                 FixPath(KeyFileElementContent) <> KeyFileElementContent Then
                KeyFile = FixPath(xNode.Value)
              End If
            Else
              ' Check if this is a file ID of a row
              Dim oFileIdentifier As clRowIdentifier = Nothing
              Try
                oFileIdentifier = clRowIdentifier.DeSerializeWebFullID(xNode.Value)
              Catch ex As Exception
              End Try
              Try
                If oFileIdentifier Is Nothing Then clRowIdentifier.DeSerializeWithUnderscores(xNode.Value)
              Catch ex As Exception
              End Try
              Try
                If oFileIdentifier Is Nothing Then clRowIdentifier.DeSerialize(xNode.Value)
              Catch ex As Exception
              End Try
              ' Use the key file of the bank credential
              Try
                KeyFile = mBankCredential.KeyFile
              Catch ex As Exception
              End Try
              ' Generic fallback only for webcontacts
              If oFileIdentifier IsNot Nothing AndAlso oFileIdentifier.TableID = "7Q" Then
                ' The data block is taken from a pool under a caller tag, and the Using block
                ' gives it back after the single row query.
                Using oDBIDBlock As clDataBlock =
                                 CType(clDataBlockPool.Acquire("clFinTSSession.GetKeyFile"), clDataBlock)
                  Dim strAltKeyPath As String = oDBIDBlock.QueryRow(oFileIdentifier, False).FieldData(
                    "7Q801").ValueString
                  If clArchiveStorage.Exists(FixPath(strAltKeyPath)) Then KeyFile = FixPath(strAltKeyPath)
                End Using
              End If
            End If
            ' Existence is checked through archive storage, which may not be the local filesystem.
            ' A missing key file stops the constructor with Checked False.
            If IsNotEmpty(KeyFile) AndAlso Not clArchiveStorage.Exists(KeyFile) Then
              ShowError(_TF(
                "Die Schlüsseldatei {0}, die in der Ebics Zugangsdatei hinterlegt ist, existiert nicht.", KeyFile))
              Exit Sub
            End If

          End If
        End If
      Catch ex As Exception
        KeyFileElementContent = String.Empty
        KeyFile = String.Empty
      End Try
    Else
      ' Contact files containing neither tag are rejected, and Checked stays False.
      ShowError(_TF(
        "Der Abruf der Kontodaten für den Bankzugang {0} ist fehlgeschlagen da die Bankdatei {1} keinen bekannten Typ (FinTs/Ebics) enthält.",
        oBankCredential.Name, CertificateFile))
      Exit Sub
    End If
    Checked = True
  End Sub

  ''' <summary>
  ''' Builds the credential from the transaction type. That constructor may ask for a PIN and save
  ''' it encrypted on the account before this constructor asks again.
  ''' </summary>
  <Obsolete("use constructor with clBankCredential")>
  Public Sub New(oAccount As clFondsTransactionType)
    Me.New(New clBankingCredential(SessionInfo.DataBlock, oAccount))
  End Sub

  ''' <summary>
  ''' Fetch members are downloads and Submit members are uploads. RunBankConnectEbics maps each one
  ''' to an EBICS order type, while the FinTS path does not look at the task.
  ''' </summary>
  Public Enum enTaskType
    enFetchMT940
    enFetchCAMT
    enFetchBKA
    enFetchPTK
    enFetchHAC
    enSubmitSEPACDD
    enSubmitSEPACD1
    enSubmitSEPACCT
    enSubmitSEPACTV
    enSubmitDTAZV
  End Enum

  ''' <summary>
  ''' The return type depends on the path. FinTS returns the tool's stdout string. EBICS returns a
  ''' String for MT940 and uploads, a Byte array for the other downloads, or Nothing when the bank
  ''' has no data. An unknown Type also returns Nothing. dLastTurnOver is used only by the EBICS
  ''' CAMT and MT940 fetches.
  ''' </summary>
  Public Function RunBankConnect(nTask As clFinTSSession.enTaskType, strFileToSubmit As String,
                                 Optional dLastTurnOver As Date? = Nothing) As Object
    Select Case Type
      Case enAccessType.enFinTS
        Return RunBankConnectFinTS(nTask, strFileToSubmit)
      Case enAccessType.enEBICS
        Return RunBankConnectEbics(nTask, strFileToSubmit, dLastTurnOver)
      Case Else
        Return Nothing
    End Select
  End Function

  ''' <summary>
  ''' nTask is not used here: every call runs the same executable with the file to submit as its
  ''' first argument.
  ''' </summary>
  Private Function RunBankConnectFinTS(nTask As enTaskType, strFileToSubmit As String) As Object
    ' Ensure mimevel.Banking.FinTS executable exists in the program directory
    Dim strFinTSExe As String = Path.GetDirectoryName(ExePath) & "\mimevel.Banking.FinTS.exe"

    ' Deploy/copy if missing or outdated
    If Not FileExist(strFinTSExe) OrElse FileVersionInfo.GetVersionInfo(strFinTSExe).FileVersion < "1.0.0.2" Then
      Dim bytResource() As Byte = GetExeResourceAsBytes("eAgentur.mimevel.Banking.FinTS.exe")
      File.WriteAllBytes(strFinTSExe, bytResource)
    End If

    If Not FileExist(strFinTSExe) Then
      Throw New MimevelException("FinTs executable not found at " & strFinTSExe)
    End If

    ' The trace and download files sit next to the executable. Leftovers from an earlier run are
    ' removed first so stale data is not exported.
    Dim strFinCmdTraceFile As String = strFinTSExe & ".trace"
    Dim strFinCmdDownFile As String = strFinTSExe & ".down"
    TryKillOrRename(strFinCmdDownFile)
    TryKillOrRename(strFinCmdTraceFile)
    ' The FinTS tool is given a single IBAN/BIC pair, so more than one linked account throws. With
    ' no account at all, the index on the next line fails.
    If mBankCredential.BankAccounts.Length > 1 Then
      Throw New ArgumentException(
        "Es darf nur ein Buchungstyp beim FINTS Abruf in den Einstellungen hinterlegt werden.")
    End If
    Dim oTransactionType As clBankAccountLight = mBankCredential.BankAccounts(0)

    Dim strFinCmdParams As String
    Dim tupResult As Tuple(Of String, String)

    ' The contact file is copied through archive storage into a temporary file with the same
    ' extension, so it may live outside the local filesystem. The copy is disposed when the Using
    ' block ends, after the tool has finished.
    Using oCertFileTmp As New clTemporaryFile(Path.GetExtension(CertificateFile), True)
      clArchiveStorage.WriteAllBytes(oCertFileTmp.Path, clArchiveStorage.ReadAllBytes(CertificateFile))
      ' Positional and quoted order: file to submit, trace file, temporary contact file, PIN,
      ' IBAN, BIC, and currency, which defaults to "EUR" when Waehrung is empty.
      strFinCmdParams =
        String.Format("""{0}"" ""{1}"" ""{2}"" ""{3}"" ""{4}"" ""{5}"" ""{6}""",
                      FixPath(strFileToSubmit), strFinCmdTraceFile, oCertFileTmp.Path, Password,
                      oTransactionType.IBAN, oTransactionType.BIC, Coalesce(oTransactionType.Waehrung, "EUR"))
      tupResult = _RunExe(strFinTSExe, strFinCmdParams, Password)
    End Using
    Dim strOutput As String = tupResult.Item1
    ' FinTS results are always exported with the "sta" extension.
    Dim strResponseType As String = "sta"
    ' Exporting happens only when the setting is on and stdout is not empty. The download file is
    ' written from stdout and then from stderr in windows-1252, and copied to
    ' Kontoauszuege\yyyyMMdd_IBAN_Owner.sta under the payment folder.
    If Settings.DBProps.ExportBankStatementsOnArrival.Value AndAlso IsNotEmpty(strOutput) Then
      WriteBinaryFile(strFinCmdDownFile, System.Text.Encoding.GetEncoding("windows-1252").GetBytes(strOutput))
      WriteBinaryFile(strFinCmdDownFile,
                      System.Text.Encoding.GetEncoding("windows-1252").GetBytes(tupResult.Item2))
      TryCopy(strFinCmdDownFile,
              FixPath(Settings.DBProps.PaymentPath.FixedPathValue &
                       $"Kontoauszuege\{Today:yyyyMMdd}_{oTransactionType.IBAN}_{oTransactionType.Owner}.{strResponseType}"))
    End If
    ' Cleanup runs only on the normal path. The raw stdout string is the result.
    TryKillOrRename(strFinCmdDownFile)
    TryKillOrRename(strFinCmdTraceFile)
    Return strOutput
  End Function

  Private Function RunBankConnectEbics(nTask As enTaskType, strFileToSubmit As String,
                                       Optional dLastTurnOver As Date? = Nothing) As Object
    ' The work files are named after the tool in the temp folder, for example
    ' <temp>\EbicsCmd.exe.down and .trace. The names are the same on every run, which is why they
    ' are deleted first.
    Dim strFinCmdOutFileTmp As String = Path.GetTempPath & Path.DirectorySeparatorChar & ToolName
    Dim strFinCmdTraceFile As String = strFinCmdOutFileTmp & ".trace"
    Dim strFinCmdDownTmp As String = strFinCmdOutFileTmp & ".down"
    TryKillOrRename(strFinCmdDownTmp)
    TryKillOrRename(strFinCmdTraceFile)
    Dim strFinCmdParams As String = ""
    Dim bReturnFile As Boolean = False
    Using oCertFileTmp As New clTemporaryFile(Path.GetExtension(CertificateFile), True)

      Dim oOptionalTmpKeyFile As clTemporaryFile = Nothing
      Try
        Dim strCertificateContentTmp As String = System.Text.Encoding.UTF8.GetString(
                                     clArchiveStorage.ReadAllBytes(CertificateFile))
        ' A temporary key copy is made only when both the resolved key and the original element
        ' text are known. The element is then rewritten by plain string replacement, so a
        ' SecurityMediumID written with extra whitespace or attributes is left unchanged.
        If IsNotEmpty(KeyFile) AndAlso IsNotEmpty(KeyFileElementContent) Then
          'Erstelle temporär eine Datei, wenn es keine phys. Datei ist.
          oOptionalTmpKeyFile = New clTemporaryFile(Path.GetExtension(KeyFile), True)

          clArchiveStorage.WriteAllBytes(oOptionalTmpKeyFile.Path, clArchiveStorage.ReadAllBytes(KeyFile))

          strCertificateContentTmp =
            strCertificateContentTmp.Replace($"<SecurityMediumID>{KeyFileElementContent}</SecurityMediumID>",
                                             $"<SecurityMediumID>{oOptionalTmpKeyFile.Path}</SecurityMediumID>")
        End If
        ' The tool always reads this temporary UTF-8 copy, never the stored contact file, so the
        ' rewritten key path never reaches storage.
        clArchiveStorage.WriteAllBytes(oCertFileTmp.Path, System.Text.Encoding.UTF8.GetBytes(strCertificateContentTmp))

        Select Case nTask
          ' For CAMT and MT940 downloads the start date is dLastTurnOver as yyyy-MM-dd when given.
          ' Otherwise it is ImportSTAFromDate formatted with the 0000-00-00 pattern.
          Case enTaskType.enFetchCAMT
            strFinCmdParams = $"{"download"} -ordertype {"C53"} -contactfile ""{oCertFileTmp.Path}"" -pin ""{Password}"" -contactpassword ""{Password}"" -trace ""{strFinCmdTraceFile}"" -orderdata ""{strFinCmdDownTmp}"" -fromdate {If(dLastTurnOver.HasValue, dLastTurnOver.Value.ToString("yyyy-MM-dd"), Settings.DBProps.ImportSTAFromDate.Value.ToString("0000-00-00"))}"
            bReturnFile = True
          Case enTaskType.enFetchMT940
            strFinCmdParams = $"{"download"} -ordertype {"STA"} -contactfile ""{oCertFileTmp.Path}"" -pin ""{Password}"" -contactpassword ""{Password}""  -trace ""{strFinCmdTraceFile}"" -orderdata ""{strFinCmdDownTmp}"" -fromdate {If(dLastTurnOver.HasValue, dLastTurnOver.Value.ToString("yyyy-MM-dd"), Settings.DBProps.ImportSTAFromDate.Value.ToString("0000-00-00"))}"
            bReturnFile = True
          ' BKA, PTK and HAC downloads always start from ImportSTAFromDate and ignore
          ' dLastTurnOver.
          Case enTaskType.enFetchBKA
            strFinCmdParams = $"{"download"} -ordertype {"BKA"} -contactfile ""{oCertFileTmp.Path}"" -pin ""{Password}"" -contactpassword ""{Password}""  -trace ""{strFinCmdTraceFile}"" -orderdata ""{strFinCmdDownTmp}"" -fromdate {Settings.DBProps.ImportSTAFromDate.Value.ToString("0000-00-00")}"
            bReturnFile = True

          Case enTaskType.enFetchPTK
            strFinCmdParams = $"{"download"} -ordertype {"PTK"} -contactfile ""{oCertFileTmp.Path}"" -pin ""{Password}"" -contactpassword ""{Password}""  -trace ""{strFinCmdTraceFile}"" -orderdata ""{strFinCmdDownTmp}"" -fromdate {Settings.DBProps.ImportSTAFromDate.Value.ToString("0000-00-00")}"
            bReturnFile = True

          Case enTaskType.enFetchHAC
            strFinCmdParams = $"{"download"} -ordertype {"HAC"} -contactfile ""{oCertFileTmp.Path}"" -pin ""{Password}"" -contactpassword ""{Password}""  -trace ""{strFinCmdTraceFile}"" -orderdata ""{strFinCmdDownTmp}"" -fromdate {Settings.DBProps.ImportSTAFromDate.Value.ToString("0000-00-00")}"
            bReturnFile = True

            '*** Upload ***
          Case enTaskType.enSubmitSEPACDD
            ' For uploads the order data is the file to submit, not a download file. bReturnFile
            ' False makes RunFinCmdExe return the tool's stdout instead of reading a file.
            strFinCmdParams = $"{"upload "} -ordertype {"CDD"} -contactfile ""{oCertFileTmp.Path}"" -pin ""{Password}"" -contactpassword ""{Password}""  -trace ""{strFinCmdTraceFile}"" -orderdata ""{FixPath(strFileToSubmit)}""                      "
            bReturnFile = False
          Case enTaskType.enSubmitSEPACD1
            strFinCmdParams = $"{"upload "} -ordertype {"CD1"} -contactfile ""{oCertFileTmp.Path}"" -pin ""{Password}"" -contactpassword ""{Password}""  -trace ""{strFinCmdTraceFile}"" -orderdata ""{FixPath(strFileToSubmit)}""                      "
            bReturnFile = False
          Case enTaskType.enSubmitSEPACCT
            strFinCmdParams = $"{"upload "} -ordertype {"CCT"} -contactfile ""{oCertFileTmp.Path}"" -pin ""{Password}"" -contactpassword ""{Password}""  -trace ""{strFinCmdTraceFile}"" -orderdata ""{FixPath(strFileToSubmit)}""                      "
            bReturnFile = False
          Case enTaskType.enSubmitSEPACTV
            strFinCmdParams = $"{"upload "} -ordertype {"CTV"} -contactfile ""{oCertFileTmp.Path}"" -pin ""{Password}"" -contactpassword ""{Password}""  -trace ""{strFinCmdTraceFile}"" -orderdata ""{FixPath(strFileToSubmit)}""                      "
            bReturnFile = False
          Case enTaskType.enSubmitDTAZV
            strFinCmdParams = $"{"upload "} -ordertype {"AZV"} -contactfile ""{oCertFileTmp.Path}"" -pin ""{Password}"" -contactpassword ""{Password}""  -trace ""{strFinCmdTraceFile}"" -orderdata ""{FixPath(strFileToSubmit)}""                      "
            bReturnFile = False
        End Select

        ' The Finally block disposes the temporary key copy, and then the Using block disposes the
        ' temporary contact copy, both after the tool has returned. An nTask outside the Select
        ' leaves the arguments empty.
        Return RunFinCmdExe(nTask, strFinCmdParams, strFinCmdDownTmp, strFinCmdTraceFile, bReturnFile)
      Finally
        If oOptionalTmpKeyFile IsNot Nothing Then oOptionalTmpKeyFile.Dispose()
      End Try
    End Using
  End Function

  ''' <summary>
  ''' The result comes only from the two redirected streams, as (stdout, stderr). The exit code is
  ''' never read, so failures must be recognised from the text or from missing output files.
  ''' </summary>
  Private Function _RunExe(strExePath As String, strCmdArgs As String, strPasswordToRemoveFromTrace As String) As Tuple(Of String, String)
    Dim si As New ProcessStartInfo(strExePath, strCmdArgs)
    si.UseShellExecute = False
    si.CreateNoWindow = True
    si.RedirectStandardOutput = True
    si.RedirectStandardError = True
    ' Stdout is decoded as code page 850. Stderr uses the default encoding because no encoding is
    ' set for it.
    si.StandardOutputEncoding = System.Text.Encoding.GetEncoding(850)
    Dim oProcess As New Process()
    oProcess.StartInfo = si

    Try
      ' The password is replaced in the traced command so the PIN does not appear in the trace.
      Trace("clFinTSSession.RunExe", "Command: """ & strExePath & """ " & strCmdArgs.Replace(strPasswordToRemoveFromTrace, "**removedpwd**"))
      ' Run tool
      oProcess.Start()

      ' Read output of tool.
      Dim strOutputFinCmd As String = oProcess.StandardOutput.ReadToEnd()
      ' Stderr is read only after stdout has reached its end.
      Dim strErrorFinCmd As String = oProcess.StandardError.ReadToEnd()
      Trace("clFinTSSession.RunExe", "StdError: " & strErrorFinCmd)
      Return New Tuple(Of String, String)(strOutputFinCmd, strErrorFinCmd)
    Catch ex As Exception
      ' The failure is traced and then rethrown with Throw, which keeps the original stack trace.
      Trace("clFinTSSession.RunExe", "Crash", ex.ToString)
      Throw
    Finally
      ' Close frees the Process resources on success and on failure.
      oProcess.Close()
    End Try
  End Function

  ''' <summary>
  ''' For downloads the data file must exist and must not be empty. The only accepted empty result
  ''' is stdout starting with [EBICS_NO_DOWNLOAD_DATA_AVAILABLE] together with empty stderr, which
  ''' returns Nothing. Any other empty result throws with stdout and stderr joined by a line break.
  ''' </summary>
  Private Function RunFinCmdExe(nTask As enTaskType, strFinCmdArgs As String, strDataFile As String,
                                strTraceFile As String, bReturnFile As Boolean) As Object
    Try
      'Tool ausführen
      Dim tupResult As Tuple(Of String, String) = _RunExe(ToolPath, strFinCmdArgs, Password)
      ' Read output of tool.
      Dim strOutputFinCmd As String = MakeText(tupResult.Item1)
      Dim strOutputError As String = MakeText(tupResult.Item2)
      If bReturnFile Then
        If Not File.Exists(strDataFile) OrElse New FileInfo(strDataFile).Length = 0 Then
          If strOutputFinCmd.StartsWith(
            "[EBICS_NO_DOWNLOAD_DATA_AVAILABLE]") AndAlso IsEmpty(strOutputError) Then
            TraceInfo("NO EBICS DOWNLOAD DATA ON THE BANK SERVER: " & strOutputFinCmd)
            Return Nothing
          Else
            Throw New MimevelException(strOutputFinCmd & vbCrLf & strOutputError)
          End If
        Else
          ' MT940 is returned as windows-1252 text and the other downloads as raw bytes, so
          ' callers receive either a String or a Byte array.
          Dim bytData As Object = Nothing
          Dim strTaskType As String = ""
          Select Case nTask
            Case enTaskType.enFetchCAMT
              bytData = LoadFile(strDataFile)
              strTaskType = "camt"
            Case enTaskType.enFetchMT940
              bytData = If(FileExist(strDataFile),
                           File.ReadAllText(strDataFile, System.Text.Encoding.GetEncoding("windows-1252")), "")
              strTaskType = "sta"
            Case enTaskType.enFetchBKA
              bytData = LoadFile(strDataFile)
              strTaskType = "bka"
            Case enTaskType.enFetchPTK
              bytData = LoadFile(strDataFile)
              strTaskType = "ptk"
            Case enTaskType.enFetchHAC
              bytData = LoadFile(strDataFile)
              strTaskType = "hac"
          End Select

          ' CAMT and MT940 downloads are exported when the setting is on, and every download is
          ' exported in debug mode. The name is Kontoauszuege\yyyyMMdd_<credential name>_.<type>,
          ' for example yyyyMMdd_Konto X_.camt.
          If (Settings.DBProps.ExportBankStatementsOnArrival.Value AndAlso  _
             (nTask.IsAnyOf(enTaskType.enFetchCAMT, enTaskType.enFetchMT940))) OrElse
             DebugMode(True) Then
            TryCopy(strDataFile, FixPath(Settings.DBProps.PaymentPath.FixedPathValue &
                                          $"Kontoauszuege\{Today:yyyyMMdd}_{mBankCredential.Name}_.{strTaskType}"))
          End If

          ' The trace must be read before its file is deleted just below. The data file is deleted
          ' too, after its content has been loaded into bytData.
          Dim strTraceData As String = If(FileExist(strTraceFile),
                                          File.ReadAllText(strTraceFile,
                                                           System.Text.Encoding.GetEncoding("windows-1252")),
                                          "")
          TryKillOrRename(strDataFile)
          TryKillOrRename(strTraceFile)
          Trace("GetBankDataData", "StdOut: " & strOutputFinCmd)
          Trace("GetBankDataData", "Trace: " & strTraceData)
          Return bytData
        End If
      Else
        ' Upload output is traced only up to 500 characters. For example, 1200 characters are
        ' traced as the first 500 plus "Data truncated (1200 chars)".
        Trace("GetBankDataData", "Data:" & Left(strOutputFinCmd, 500) &
              If(strOutputFinCmd.Length <= 500, "", vbCrLf & "Data truncated (" & strOutputFinCmd.Length.ToString & " chars)"))
        Return strOutputFinCmd
      End If
    Catch ex As Exception
      Trace("GetMT940Data", "Crash", ex.ToString)
      Throw
    End Try
  End Function

  Private Shared gmFinTsAssembly As Reflection.Assembly = Nothing

  ''' <summary>
  ''' Set by the constructor from the contact file's root tag, and RunBankConnect branches on it.
  ''' </summary>
  Public Enum enAccessType
    enFinTS
    enEBICS
  End Enum

  ''' <summary>
  ''' Holds the PIN, the contact and key file references, the download flags and the accounts and
  ''' transaction types for one credential. It can be built from a web setting, from a transaction
  ''' type, or internally as one credential per transaction type.
  ''' </summary>
  Public Class clBankingCredential
    Inherits clManagedClass

    Private mlstBankAccounts As New List(Of clBankAccountLight)
    Private mlstTransactionTypes As New List(Of clFondsTransactionType)
    Private mstrPin As String
    ''' <summary>
    ''' The sequence fields hold file sequence IDs, while mstrSettingFile and mstrKeyFile hold
    ''' paths. The SettingFile and KeyFile getters turn IDs into paths and keep the result.
    ''' </summary>
    Private mstrSettingFileSequence As String
    Private mstrKeyFileSequence As String
    Private mstrSettingFile As String
    Private mstrKeyFile As String
    Private mstrSettingName As String
    ''' <summary>
    ''' CAMT fetching is on unless the setting says otherwise, and FetchCamt additionally turns it
    ''' off for FinTS contact files.
    ''' </summary>
    Private mbFetchCamt As Boolean = True
    Private mbDownloadProtocolls As Boolean = False
    Private mbDownloadBankReceipts As Boolean = False
    ''' <summary>
    ''' Flags whose setting is empty keep their defaults. Accounts are the KV rows whose B2812
    ''' equals the setting name and whose B2808 is empty or null, and B2910 must also be non-null
    ''' when SecondSetOfEyesBankAccounts is on.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oSetting As clSettings.clWebSetting)
      MyBase.New(oDataBlock)
      mstrSettingName = oSetting.Name
      mstrPin = oSetting.GetSetting(SettingPin)
      mstrSettingFileSequence = oSetting.GetSetting(SettingContactFile)
      mstrKeyFileSequence = oSetting.GetSetting(SettingContactKeyFile)
      If IsNotEmpty(oSetting.GetSetting(SettingFetchMT940)) Then
        mbFetchCamt = Not MakeBool(oSetting.GetSetting(SettingFetchMT940))
      End If
      If IsNotEmpty(oSetting.GetSetting(SettingDownloadProtocolls)) Then
        mbDownloadProtocolls = MakeBool(oSetting.GetSetting(SettingDownloadProtocolls))
      End If
      If IsNotEmpty(oSetting.GetSetting(SettingDownloadBankReceipts)) Then
        mbDownloadBankReceipts = MakeBool(oSetting.GetSetting(SettingDownloadBankReceipts))
      End If
      Dim oBCSQL As New clSQLQueryNew(xtbl.KV.Table)
      oBCSQL.Where.AddSimplePart("B2812", mstrSettingName) 'BKPR Check 20251216, only reading data
      oBCSQL.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("B2808"))
      If Settings.DBProps.SecondSetOfEyesBankAccounts.Value Then
        oBCSQL.Where.AddSimplePart("B2910", Nothing, (enClause_Operator.Clause_IS Or enClause_Operator.Modifier_NOT))
      End If
      For Each oRowData As clRowData In oBCSQL.GetRowDataList(oDataBlock)
        mlstBankAccounts.Add(New clBankAccountLight(oDataBlock, oRowData))
      Next
      ' Transaction types are BT rows of the first account's owner whose 613B2 is one of the
      ' account keys. The allowed-owners filter is added only when the rights manager returns a
      ' non-empty list, so Nothing or an empty list means no owner restriction.
      If mlstBankAccounts.Count > 0 Then
        Dim oBTSQL As New clSQLQueryNew(xtbl.BT.Table)
        oBTSQL.Where.AddSimplePart("61724", mlstBankAccounts.First.Owner)
        oBTSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn("613B2", mlstBankAccounts.Select(Function(
                                                                                            oBankAccount) oBankAccount.Key)))
        Dim arrAllowedOwners() As String = RightsManager.GetAllowedAccountingOwners(DataBlock)
        If arrAllowedOwners IsNot Nothing AndAlso arrAllowedOwners.Length > 0 Then
          oBTSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn("61999",
                                                                 arrAllowedOwners))
        End If
        For Each oRowData As clRowData In oBTSQL.GetRowDataList(DataBlock)
          mlstTransactionTypes.Add(New clFondsTransactionType(DataBlock, oRowData))
        Next
      End If
    End Sub
    ''' <summary>
    ''' The account's own contact file is used only when the 61808 and 61809 fields exist. A missing
    ''' PIN is asked for, stored RC2-encrypted on the account and saved, then decrypted back, and an
    ''' empty result throws. Cancelling the prompt exits before the transaction type is added.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oAccount As clFondsTransactionType)
      MyBase.New(oDataBlock)
      If FieldMap.ContainsKey("61808") AndAlso FieldMap.ContainsKey("61809") Then

        mstrSettingFile = oAccount.FintsContactFile
        If IsNotEmpty(mstrSettingFile) Then
          If IsEmpty(oAccount.FintsContactPin) Then
            If PasswordInputBox(Nothing, _T(""), _TF(
              "Bitte geben Sie das Passwort für das Konto {0} bei der {1}/{2} ein:",
              If(IsEmpty(oAccount.IBAN), oAccount.AccountNumber, oAccount.IBAN), oAccount.BankName,
              If(IsEmpty(oAccount.BIC), oAccount.BankNumber, oAccount.BIC)),
                                mstrPin) <> DialogResult.OK Then Exit Sub
            oAccount.FintsContactPin = clCryptoAPI.EncryptSavedPasswordRC2(mstrPin)
            oAccount.Save()
          End If
          mstrPin = clCryptoAPI.DecryptSavedPasswordRC2(oAccount.FintsContactPin)
          If IsEmpty(mstrPin) Then Throw New ArgumentException(_T(""))
          mstrSettingName = _TF("Konto {0} bei der {1}/{2}",
                                If(IsEmpty(oAccount.IBAN), oAccount.AccountNumber, oAccount.IBAN),
                                oAccount.BankName,
                                If(IsEmpty(oAccount.BIC), oAccount.BankNumber, oAccount.BIC))
          mlstBankAccounts.Add(New clBankAccountLight(oDataBlock, oAccount))
        End If
      End If
      ' Without an own contact file, the credentials of the account's FinanceAccount row are used,
      ' while the transaction type stays this account. If that gives no contact file sequence
      ' either, an exception is thrown.
      If IsEmpty(mstrSettingFile) Then
        If IsNotEmpty(oAccount.FinanceAccount) Then
          Dim oAccountingGroup As New clBankAccountLight(DataBlock,
                                                         DataBlock.QueryRow(
                                                           New clRowIdentifier(oAccount.FinanceAccount, xtbl.KV.Table)))
          If oAccountingGroup.Credentials IsNot Nothing Then
            'Uses the accounttype from fonds, but the credentials from the accounting group.
            mstrSettingName = oAccountingGroup.Credentials.Name
            mstrPin = oAccountingGroup.Credentials.GetSetting(SettingPin)
            mstrSettingFileSequence = oAccountingGroup.Credentials.GetSetting(SettingContactFile)
            mstrKeyFileSequence = oAccountingGroup.Credentials.GetSetting(SettingContactKeyFile)
            If IsNotEmpty(oAccountingGroup.Credentials.GetSetting(SettingFetchMT940)) Then
              mbFetchCamt = Not MakeBool(oAccountingGroup.Credentials.GetSetting(SettingFetchMT940))
            End If
            If IsNotEmpty(oAccountingGroup.Credentials.GetSetting(SettingDownloadProtocolls)) Then
              mbDownloadProtocolls = MakeBool(oAccountingGroup.Credentials.GetSetting(SettingDownloadProtocolls))
            End If
            If IsNotEmpty(oAccountingGroup.Credentials.GetSetting(SettingDownloadBankReceipts)) Then
              mbDownloadBankReceipts = MakeBool(oAccountingGroup.Credentials.GetSetting(SettingDownloadBankReceipts))
            End If
            mlstBankAccounts.Add(oAccountingGroup)
          End If
        End If
        If IsEmpty(mstrSettingFileSequence) Then
          Throw New ArgumentException(_TF(
            "Feld BT_FintsContactFile muss in der Datenbank vorhanden und beim Buchungschlüssel {0}/{1} gefüllt sein, alternativ muss BT_Financeaccount gefüllt sein und dort ein valides Credential hinterlegt sein.",
            oAccount.Key, oAccount.Owner))
        End If
      End If
      'Alle mBankCredential dürfen EInnahmen und Ausgaben erhalten, ohne Unterscheidung.
      mlstTransactionTypes.Add(oAccount)
    End Sub
    ''' <summary>
    ''' Takes already resolved values, so the copy does not need to look up sequences again. Its
    ''' name is built from this account, the download flags keep their False defaults, and it holds
    ''' exactly one account and one transaction type.
    ''' </summary>
    Protected Sub New(oDataBlock As clDataBlock, oAccount As clFondsTransactionType,
                      strPin As String, strSettingFileSequence As String, strKeyFileSequence As String,
                      strSettingFile As String, strKeyFile As String, bFetchCamt As Boolean)
      MyBase.New(oDataBlock)
      'Diese Variante wird nur intern für ToSingleCredentialsPerTransactionType verwendet.
      mstrPin = strPin
      mstrSettingFileSequence = strSettingFileSequence
      mstrKeyFileSequence = strKeyFileSequence
      mstrSettingFile = strSettingFile
      mstrKeyFile = strKeyFile
      mbFetchCamt = bFetchCamt
      mstrSettingName = _TF("Konto {0} bei der {1}/{2}",
                            If(IsEmpty(oAccount.IBAN), oAccount.AccountNumber, oAccount.IBAN),
                            oAccount.BankName,
                            If(IsEmpty(oAccount.BIC), oAccount.BankNumber, oAccount.BIC))
      mlstTransactionTypes.Add(oAccount)
      mlstBankAccounts.Add(New clBankAccountLight(oDataBlock, oAccount))
    End Sub

    Public Property Pin As String
      Get
        Return mstrPin
      End Get
      Set(value As String)
        mstrPin = value
      End Set
    End Property
    ''' <summary>
    ''' The first read with an empty path resolves the sequence ID and keeps the fixed path. If the
    ''' file is not found, the path stays empty and the lookup is retried on the next read. A
    ''' non-empty value from the setter is never replaced by the sequence.
    ''' </summary>
    Public Property SettingFile As String
      Get
        If IsEmpty(mstrSettingFile) AndAlso IsNotEmpty(mstrSettingFileSequence) Then
          Dim oFile As clFile = clFile.GetFileBySequenceID(DataBlock, mstrSettingFileSequence)
          If oFile IsNot Nothing Then
            mstrSettingFile = FixPath(oFile.File)
          End If
        End If
        Return mstrSettingFile
      End Get
      Set(value As String)
        mstrSettingFile = value
      End Set
    End Property
    Public Property KeyFile As String
      Get
        If IsEmpty(mstrKeyFile) AndAlso IsNotEmpty(mstrKeyFileSequence) Then
          Dim oFile As clFile = clFile.GetFileBySequenceID(DataBlock, mstrKeyFileSequence)
          If oFile IsNot Nothing Then
            mstrKeyFile = FixPath(oFile.File)
          End If
        End If
        Return mstrKeyFile
      End Get
      Set(value As String)
        mstrKeyFile = value
      End Set
    End Property
    ''' <summary>
    ''' FetchCamt is always False for FinTS contact files, whatever the setting says. Each read goes
    ''' through IsFinTS and reads the contact file again.
    ''' </summary>
    Public ReadOnly Property FetchCamt As Boolean
      Get
        Return mbFetchCamt AndAlso Not IsFinTS
      End Get
    End Property
    Public ReadOnly Property Name() As String
      Get
        Return mstrSettingName
      End Get
    End Property
    ''' <summary>
    ''' Returns a new array on each call, so changes to the array do not touch the credential's
    ''' list.
    ''' </summary>
    Public ReadOnly Property BankAccounts As clBankAccountLight()
      Get
        Return mlstBankAccounts.ToArray
      End Get
    End Property
    Public ReadOnly Property TransactionTypes As clFondsTransactionType()
      Get
        Return mlstTransactionTypes.ToArray
      End Get
    End Property
    Public ReadOnly Property HasTransactionTypes As Boolean
      Get
        Return mlstTransactionTypes IsNot Nothing AndAlso mlstTransactionTypes.Count > 0
      End Get
    End Property

    ''' <summary>
    ''' Reads the contact file on every call and returns False when the file cannot be found or
    ''' lacks the tag, even if it is an EBICS file.
    ''' </summary>
    Public ReadOnly Property IsFinTS As Boolean
      Get
        Return If(GetSettingsFileContent.ContainsCI("<fincontact>"), 
                  True, 
                  False)
      End Get
    End Property
    Public ReadOnly Property DownloadProtocolls As Boolean
      Get
        Return mbDownloadProtocolls
      End Get
    End Property
    Public ReadOnly Property DownloadBankReceipts As Boolean
      Get
        Return mbDownloadBankReceipts
      End Get
    End Property
    ''' <summary>
    ''' Uses the same path resolution as the session constructor: the path as given, then relative
    ''' to the payment folder's Konten subfolder. Returns an empty string when neither path exists.
    ''' </summary>
    Friend Function GetSettingsFileContent() As String
      ' Check if SettingFile is not empty and the file exists
      If IsNotEmpty(SettingFile) Then
        Dim strFilename As String = SettingFile
        If Not FileExist(strFilename) Then
          Dim strWorkPath As String = Settings.DBProps.PaymentPath.FixedPathValue & "Konten\"
          CheckPath(strWorkPath)
          strFilename = Path.Combine(strWorkPath, strFilename)
        End If
        If FileExist(strFilename) Then
          Return Text.Encoding.UTF8.GetString(LoadFile(strFilename))
        End If
      End If

      ' Return an empty string if the file doesn't exist
      Return String.Empty
    End Function

    ''' <summary>
    ''' Produces one credential per transaction type. All of them share the PIN and the file
    ''' references, and FetchCamt is evaluated again on each pass, which reads the contact file each
    ''' time.
    ''' </summary>
    Friend Function ToSingleCredentialsPerTransactionType() As List(Of clBankingCredential)
      Dim lstCredentials As New List(Of clBankingCredential)
      For Each oAccount As clFondsTransactionType In mlstTransactionTypes
        lstCredentials.Add(New clBankingCredential(DataBlock, oAccount, Pin, mstrSettingFileSequence,
                                                   mstrKeyFileSequence, SettingFile, KeyFile, FetchCamt))
      Next
      Return lstCredentials
    End Function
  End Class
End Class

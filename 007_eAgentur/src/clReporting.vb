' Builds regulatory report files from a report header row and its report rows, and maintains the
' data around them: importing position data, copying headers and reports into new periods,
' recalculating reported values and creating plan positions from templates. CreateDatei resolves a
' header, report or file-transmission identifier to the header. It loads the company, the optional
' group company and the report rows, prepares an export folder and hands everything to one
' recipient-specific writer; each writer turns its writer class's output into clFileTransmission
' objects, which FillFIData places, writes and saves. Header field Q3803 holds the running file
' number that the writers raise before building file names, and CreateDatei saves the header once
' a path comes back. A clReportingAbortException raised while writing becomes a Nothing result,
' and the imports run inside one ExecLayer transaction that is rolled back whenever it is still
' open on leaving.
Partial Public Class clReporting
	''' <summary>
	''' Short module tokens, tested as substrings or prefixes of header field Q3815 or plan type
	''' P06Q2 and passed as the module name to RecalculateReportingValues; several also occur inside
	''' the longer recipient names below, e.g. "AWS" in "BBk_AWS".
	''' </summary>
	Public Const REPORTING_TOKEN_InvV As String = "InvV"
	Public Const REPORTING_TOKEN_AIFMD As String = "AIFMD"
	Public Const REPORTING_TOKEN_AWS As String = "AWS"
	Public Const REPORTING_TOKEN_AWZEL As String = "AWZEL"
	Public Const REPORTING_TOKEN_AUSWI As String = "AUSWI"

	Public Const REPORTING_TOKEN_CRS As String = "CRS"
	Public Const REPORTING_TOKEN_FATCA As String = "FATCA"
	Public Const REPORTING_TOKEN_FSAK As String = "FSAK"
	Public Const REPORTING_TOKEN_DAC6 As String = "DAC6"
	Public Const REPORTING_TOKEN_InfoReg As String = "InfoReg"

	''' <summary>
	''' Recipient names: CreateDatei picks the writer by exact match against these, and
	''' AppendGenericFilename starts the export subfolder with them; names starting with "BBk_" get
	''' a folder per year.
	''' </summary>
	Public Const BBk_InvV As String = "BBk_InvV"
	Public Const AIFMD As String = "AIFMD"
	Public Const BaFin_InfoReg As String = "BaFin_InfoReg"

	Public Const BBk_AWS As String = "BBk_AWS"
	Public Const BBk_AWZEL As String = "BBk_AWZEL"
	Public Const BBk_AUSWI As String = "BBk_AUSWI"

	Public Const BZSt_CRS As String = "BZSt_CRS"
	Public Const BZSt_FATCA As String = "BZSt_FATCA"
	Public Const BZSt_FSAK As String = "BZSt_FSAK"
	Public Const BZSt_DAC6 As String = "BZSt_DAC6"

	''' <summary>
	''' ESMA is tested as a prefix of Q3815 to decide whether period dates and frequency are filled
	''' on copies; the country variants below pick the archive format and per-fund files in
	''' ReportingAIFMD.
	''' </summary>
	Public Const ESMA As String = "ESMA"

	Public Const CRS_DE As String = "CRS_DE"
	Public Const CRS_LU As String = "CRS_LU"

	Public Const FATCA_DE As String = "FATCA_DE"
	Public Const FATCA_LU As String = "FATCA_LU"

	Public Const ESMA_DE As String = "ESMA_DE"
	Public Const ESMA_LU As String = "ESMA_LU"
	Public Const ESMA_LI As String = "ESMA_LI"
	Public Const ESMA_GB As String = "ESMA_GB"

	''' <summary>
	''' Returns the header row for a header or report identifier. A Q3 identifier is read directly;
	''' for a Q0 report row the row is read first, and its Q06Q3 key with its Q0999 owner points to
	''' the header on the MK table. Any other table throws a MimevelException, which CreateDatei
	''' does not catch because it calls this before its Try.
	''' </summary>
	Public Shared Function GetKopf(ByVal DataBlock As clDataBlock, ByVal oRI As clRowIdentifier) As clRowData
		Select Case oRI.TableID
			Case "Q3"
				Return DataBlock.QueryRow(oRI, False)
			Case "Q0"
				Dim rdMe = DataBlock.QueryRow(oRI, False)
				Dim riKopf = New clRowIdentifier(rdMe.FieldData("Q06Q3").ValueString, rdMe.FieldData("Q0999").ValueString, xtbl.MK.Table)
				Return DataBlock.QueryRow(riKopf, False)
			Case Else
				Throw New mimevel.common.Exceptions.MimevelException("CreateDatei nur für MK und ML")
		End Select
	End Function

    ''' <summary>
    ''' Overload without a submission type: a C6 identifier still loads its transmission as
    ''' ancestor, but the BZSt writers receive Nothing as oPatchType.
    ''' </summary>
    Public Shared Function CreateDatei(ByVal DataBlock As clDataBlock, ByVal oRI As clRowIdentifier, ByVal strReportingType As String) As String
        Return CreateDatei(DataBlock, oRI, strReportingType, Nothing)
    End Function

    ''' <summary>
    ''' Writes the file of a report header (Q3), of one report (Q0) or, for a cancellation, correction,
    ''' change or deletion, of the report behind a file transmission (C6) with the writer of the
    ''' recipient, and saves the header. Returns the path of the file, or Nothing when none was written.
    ''' </summary>
    Public Shared Function CreateDatei(ByVal DataBlock As clDataBlock, ByVal oRI As clRowIdentifier, ByVal strReportingType As String, ByVal oPatchType As eAgentur.Meldewesen.mdReporting.enSubmissionType) As String
        ' For a C6 transmission identifier, the transmission is loaded and its report is addressed
        ' by MeldungsID and owner on the ML table, so GetKopf and GetReports work on that report;
        ' the transmission is later passed to the BZSt writers as ancestor of the follow-up
        ' submission. For Q3 and Q0 identifiers oFile stays Nothing.
        Dim oFile As clFileTransmission = Nothing
        Dim oMeldung As clRowIdentifier = oRI
        If oRI.TableID = "C6" Then
            oFile = New clFileTransmission(DataBlock, oRI)
            oMeldung = New clRowIdentifier(oFile.MeldungsID, oFile.Owner, xtbl.ML.Table)
        End If
        Dim oKopf As clRowData = GetKopf(DataBlock, oMeldung)
        ' The company comes from header field Q362A, and the group company comes from Q332A only
        ' when that field is filled, both under the header owner Q3999; otherwise oKonzern stays
        ' Nothing and every writer receives it as such.
        Dim oGesellschaft As clRowData = DataBlock.QueryRow(New clRowIdentifier(oKopf.FieldData("Q362A", Nothing).ValueString, oKopf.FieldData("Q3999", Nothing).ValueString, xtbl.GS.Table), False)
        Dim oKonzern As clRowData = Nothing
        If mdTools.IsNotEmpty(oKopf.FieldData("Q332A", Nothing).ValueString) Then
            oKonzern = DataBlock.QueryRow(New clRowIdentifier(oKopf.FieldData("Q332A", Nothing).ValueString, oKopf.FieldData("Q3999", Nothing).ValueString, xtbl.GS.Table), False)
        End If
        ' With a Q0 identifier GetReports narrows the list to that single report; with a Q3
        ' identifier every report of the header is included.
        Dim arrBestandteile As clRowData() = GetReports(DataBlock, oKopf, oMeldung).ToArray()
        Try
            ' The export root is the configured ExportPath plus "Meldungen\". The recipient
            ' subfolder is appended afterwards by AppendGenericFilename, which leaves strPath
            ' unchanged when archive storage is not a real filesystem.
            Dim strPath As String = Settings.DBProps.ExportPath.FixedPathValue & "Meldungen\"
            mdTools.CheckPath(strPath, True, Nothing)
            AppendGenericFilename(strPath, strReportingType, oKopf, strReportingType.StartsWith("BBk_"))
            Dim strResult As String = Nothing
            ' An unknown strReportingType matches no Case, so strResult stays Nothing and the
            ' method returns Nothing without saving the header. Only the BZSt writers receive the
            ' ancestor file and the patch type, and InfoReg needs nothing but the header.
            Select Case strReportingType
                Case BBk_InvV
                    strResult = ReportingBbk_Invv(DataBlock, oKopf, oGesellschaft, oKonzern, arrBestandteile, strPath)
                Case BBk_AWS
                    strResult = ReportingBBk_AWS(DataBlock, oKopf, oGesellschaft, oKonzern, arrBestandteile, strPath)
                Case BBk_AWZEL
                    strResult = ReportingBbk_AWZEL(DataBlock, oKopf, oGesellschaft, oKonzern, arrBestandteile, strPath)
                Case BBk_AUSWI
                    strResult = ReportingBbk_AUSWI(DataBlock, oKopf, oGesellschaft, oKonzern, arrBestandteile, strPath)
                Case AIFMD
                    strResult = ReportingAIFMD(DataBlock, oKopf, oGesellschaft, oKonzern, arrBestandteile, strPath)
                Case BZSt_CRS
                    strResult = ReportingCrs(DataBlock, oKopf, oGesellschaft, oKonzern, arrBestandteile, strPath, oFile, oPatchType)
                Case BZSt_FATCA
                    strResult = ReportingFATCA(DataBlock, oKopf, oGesellschaft, oKonzern, arrBestandteile, strPath, oFile, oPatchType)
                Case BZSt_FSAK
                    strResult = ReportingFSAK(DataBlock, oKopf, oGesellschaft, oKonzern, arrBestandteile, strPath, oFile, oPatchType)
                Case BZSt_DAC6
                    strResult = ReportingDAC6(DataBlock, oKopf, oGesellschaft, oKonzern, arrBestandteile, strPath, oFile, oPatchType)
                Case BaFin_InfoReg
                    strResult = ReportingInfoReg(DataBlock, oKopf, strPath)
            End Select
            ' An empty or Nothing result means no file was written; the header is then not saved
            ' here, so any Q3803 change a writer made is kept only if that writer saved the header
            ' itself (FATCA, FSAK, DAC6, InfoReg). With a path the header is saved, keeping the
            ' file number used in the name for the next run.
            If mdTools.IsEmpty(strResult) Then Return Nothing
            oKopf.Save(DataBlock, Nothing, Nothing)
            Return strResult
        Catch exReportAbort As clReportingAbortException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens the "Reporting_ItemSelection" custom dialog over the MK row of the data block and
    ''' returns the rows the dialog stores under "Results" in the Values dictionary. A cancelled
    ''' dialog returns Nothing, which ReportingAIFMD and RecalculateReportingValues treat as an
    ''' abort.
    ''' </summary>
    Public Shared Function GetMultiValueBoxForReports(ByVal DataBlock As clDataBlock, ByVal oKopf As clRowData) As clRowData()
        Dim oEncasementForm = New frmCustomFormDialog(DataBlock,
                                                      "Reporting_ItemSelection",
                                                      _T("Meldung - Auswahl"), "",
                                                      True, False, Nothing, False, False)
        Dim Values As New System.Collections.Generic.Dictionary(Of String, Object)
        If oEncasementForm.ShowAndFill(DataBlock.GetRow(xtbl.MK.Table), True, Values, mdForm.GetRunningMainForm()) = DialogResult.OK Then
            ' Save runs only after OK, so a cancelled dialog stores nothing.
            oEncasementForm.Save()
        Else
            Return Nothing
        End If
        Return CType(Values.Item("Results"), clRowData())
    End Function

    ''' <summary>
    ''' Queries all ML fields for reports whose Q06Q3 and Q0999 point at the header's key and owner.
    ''' oRI may be Nothing: the null-conditional with MakeText then yields a failing table test, so
    ''' only a Q0 identifier adds its own key condition and shrinks the result to that one report.
    ''' </summary>
    Public Shared Function GetReports(DataBlock As clDataBlock, rdMK As clRowData, oRI As clRowIdentifier) As List(Of clRowData)
        Dim sqlReports As New clSQLQueryNew(xtbl.ML.Table)
        sqlReports.Fields.AddRange(xtbl.ML.Table.Fields)
        sqlReports.Where.AddSimplePart("Q06Q3", rdMK.Key)
        sqlReports.Where.AddSimplePart("Q0999", rdMK.Owner)
        If mdTypes.MakeText(oRI?.TableID) = "Q0" Then
            sqlReports.Where.AddSimplePart(oRI)
        End If
        Return sqlReports.GetRowDataList(DataBlock)
    End Function

    ''' <summary>
    ''' Extends strPath in place with "&lt;token&gt;_&lt;period&gt;" and a directory separator, then
    ''' makes sure the folder exists. With bYearOnly only the first four characters of Q3800 are
    ''' used, so all BBk_ recipients get one folder per year; Substring throws when Q3800 is shorter
    ''' than four characters. Example: "...\Meldungen\" with token BZSt_CRS and Q3800 value T
    ''' becomes "...\Meldungen\BZSt_CRS_T\". Nothing is appended when archive storage is not a real
    ''' filesystem.
    ''' </summary>
    Public Shared Sub AppendGenericFilename(ByRef strPath As String, ByVal strReportingToken As String, ByVal rdMK As clRowData, ByVal bYearOnly As Boolean)
        If Not clArchiveStorage.DefaultStorage.IsRealFilesystem Then Return
        strPath += strReportingToken & "_" & mdToolsPrivate.IIf(bYearOnly, rdMK.FieldData("Q3800").ValueString.Substring(0, 4), rdMK.FieldData("Q3800").ValueString) & IO.Path.DirectorySeparatorChar
        mdTools.CheckPath(strPath)
    End Sub

    ''' <summary>
    ''' Looks up an embedded resource by its trailing file name, searching this class's assembly
    ''' first and then oAssembly. The first resource name ending in "." plus the file name wins, so
    ''' a same-named resource in the executing assembly shadows one in oAssembly. Returns Nothing
    ''' when neither assembly has it; the caller owns the returned reader and its stream.
    ''' </summary>
    Public Shared Function GetReader(ByVal strFilename As String, oAssembly As System.Reflection.Assembly) As System.IO.StreamReader
        For Each oAssemb In {System.Reflection.Assembly.GetExecutingAssembly, oAssembly}
            For Each strResource As String In oAssemb.GetManifestResourceNames
                If strResource.EndsWith("." & strFilename) Then
                    Dim stream = oAssemb.GetManifestResourceStream(strResource)
                    Return New IO.StreamReader(stream)
                End If
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Produces one BBk_InvV XML through clReportingInvV1039x. On a real filesystem the file number
    ''' is raised until the writer's file name is not yet present in strPath; Q3803 and the writer
    ''' are rebuilt on each step, so the loop ends only once GetFilename changes with Q3803. A
    ''' three-step progress dialog is created when none is passed, and it is closed and disposed in
    ''' Finally. Returns the stored path, or Nothing when the writer yields no file.
    ''' </summary>
    Public Shared Function ReportingBbk_Invv(ByVal DataBlock As clDataBlock, ByVal oKopf As clRowData, oGesellschaft As clRowData, oKonzern As clRowData, arrBestandteile() As clRowData, ByVal strPath As String, Optional ByVal oProgress As clProgressCallback = Nothing, Optional ByVal oEinreicher As clRowData = Nothing) As String
        Dim oReporting As clReportingInvV1039x = New clReportingInvV1039x(DataBlock, oKonzern, oGesellschaft, oKopf, arrBestandteile, oEinreicher)
        Dim nDateinummer As Integer = GetDateinummer(oKopf)
        If oProgress Is Nothing Then
            oProgress = New clProgressCallback(3)
        End If
        Try
            oProgress.ShowDialog()
            oProgress.SubMessage = "Erzeuge Datei"
            If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
                ' Each collision raises nDateinummer by one, writes it into Q3803 and rebuilds the
                ' writer; e.g. starting from a computed 3, two existing names leave Q3803 at 5.
                Do While IO.File.Exists(strPath & oReporting.GetFilename)
                    nDateinummer += 1
                    oKopf.SetFieldData("Q3803", nDateinummer)
                    oReporting = New clReportingInvV1039x(DataBlock, oKonzern, oGesellschaft, oKopf, arrBestandteile, oEinreicher)
                Loop
                ' The file name is appended only on a real filesystem; otherwise strPath stays the
                ' folder and FillFIData derives an archive path instead.
                strPath &= oReporting.GetFilename
            End If
            oProgress.Increment(1)
            ' The task is waited on through Result, so a failure inside the writer surfaces as an
            ' AggregateException, which CreateDatei's Catch for clReportingAbortException does not
            ' handle.
            Dim oTransmissionFile = oReporting.GetXMLAsync(oProgress).Result
            oProgress.Increment(1)
            If oTransmissionFile IsNot Nothing Then
                oTransmissionFile.FileName = oReporting.GetFilename
                oTransmissionFile.FileType = "xml"
                oTransmissionFile.File.DMSType = "Reporting_InvV"
                ' FillFIData links the file record to the transmission, writes the XML and saves
                ' it; the FilePath it returns becomes CreateDatei's result.
                Return clReporting.FillFIData(DataBlock, oTransmissionFile, mdTools.MakeExportPath(strPath))
            Else
                oProgress.Increment(1)
            End If
        Finally
            oProgress.Done(True)
            oProgress.Dispose()
        End Try
        Return Nothing
    End Function

	''' <summary>
	''' Sets Q3803 to the next file number, then lets clReportingBBkAWS produce several
	''' transmissions keyed by relative path. Each key is appended to strPath, its folder is created
	''' on a real filesystem, and the last segment after "\" becomes the file name. Nothing entries
	''' are skipped, and a cancel stops after the current file. Returns the path of the last file
	''' stored, or Nothing if none.
	''' </summary>
	Public Shared Function ReportingBBk_AWS(ByVal DataBlock As clDataBlock, ByVal oKopf As clRowData, ByVal oGesellschaft As clRowData, ByVal oKonzern As clRowData, ByVal arrBestandteile() As clRowData, ByVal strPath As String, Optional ByVal oProgress As clProgressCallback = Nothing) As String
		Dim strResult As String = Nothing
		oKopf.SetFieldData("Q3803", GetDateinummer(oKopf))
		Dim oReporting = New clReportingBBkAWS(DataBlock, oKonzern, oGesellschaft, oKopf, arrBestandteile)
		Dim colTransformedPaths As New Dictionary(Of String, clFileTransmission)
		Dim strExportPath As String
		If oProgress Is Nothing Then
			oProgress = New clProgressCallback(colTransformedPaths.Count)
		End If
		colTransformedPaths = oReporting.GetMeldungen(oProgress)
		oProgress.ShowDialog()
		oProgress.SubMessage = mdGlobals._T("Erzeuge Datei")
		For Each kvp As KeyValuePair(Of String, clFileTransmission) In colTransformedPaths
			Dim oTransmissionFile As clFileTransmission = kvp.Value
			If oTransmissionFile Is Nothing Then Continue For
			' Example: key "Sub\A.xml" under "...\BBk_AWS_Y\" gives the folder "...\BBk_AWS_Y\Sub"
			' for FillFIData and the file name "A.xml".
			strExportPath = clArchiveStoragePath.GetDirectoryName(mdTools.FixPath(strPath & kvp.Key))
			If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
				IO.Directory.CreateDirectory(strExportPath)
			End If
			oTransmissionFile.FileName = kvp.Key.Split("\").Last
			oTransmissionFile.FileType = "xml"
			oTransmissionFile.File.DMSType = "Reporting_AWS"
			strResult = clReporting.FillFIData(DataBlock, oTransmissionFile, strExportPath)
			oProgress.Increment(1)
			If oProgress.UserTerminated Then Exit For
		Next
		oProgress.Dispose()
		oProgress.Done(True)
		Return strResult
	End Function

	''' <summary>
	''' Same pattern as ReportingBbk_Invv for one AWZEL file. The start number is Q3803 read through
	''' the data block's field accessor and clamped to at least 1, not GetDateinummer of the header.
	''' strPath is not extended with the file name here; FillFIData receives the folder and appends
	''' the name itself. The progress dialog is closed on both result branches.
	''' </summary>
	Friend Shared Function ReportingBbk_AWZEL(ByVal DataBlock As clDataBlock, ByVal oKopf As clRowData, ByVal oGesellschaft As clRowData, ByVal oKonzern As clRowData, ByVal arrBestandteile() As clRowData, ByVal strPath As String, Optional ByVal oProgress As clProgressCallback = Nothing) As String
		Dim oReporting As clReportingBBkAWZEL = New clReportingBBkAWZEL(DataBlock, oKonzern, oGesellschaft, oKopf, arrBestandteile)
		Dim nDateinummer As Integer = DataBlock("Q3803").ValueInteger
		If nDateinummer < 1 Then nDateinummer = 1
		If oProgress Is Nothing Then
			oProgress = New clProgressCallback(3)
		End If

		oProgress.ShowDialog()
		oProgress.SubMessage = "Erzeuge Datei"
		If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
			Do While IO.File.Exists(strPath & oReporting.GetFilename)
				nDateinummer += 1
				oKopf.SetFieldData("Q3803", nDateinummer)
				oReporting = New clReportingBBkAWZEL(DataBlock, oKonzern, oGesellschaft, oKopf, arrBestandteile)
			Loop
		End If
		oProgress.Increment(1)
		Dim oTransmissionFile = oReporting.GetXMLASync(oProgress).Result
		oProgress.Increment(1)
		If oTransmissionFile IsNot Nothing Then
			oTransmissionFile.FileName = oReporting.GetFilename
			oTransmissionFile.FileType = "xml"
			oTransmissionFile.File.DMSType = "Reporting_AWZEL"
			Dim Result = clReporting.FillFIData(DataBlock, oTransmissionFile, mdTools.MakeExportPath(strPath))

			oProgress.Done(True)
			oProgress.Dispose()
			Return Result
		Else
			oProgress.Increment(1)
			oProgress.Done(True)
			oProgress.Dispose()
		End If
		Return Nothing
	End Function

	''' <summary>
	''' Writes one AUSWI file per report row in arrBestandteile. The file number starts from the
	''' data block's MK row and keeps rising across rows, because each clash with an existing file
	''' raises it, writes it to Q3803 and rebuilds that row's writer. The progress maximum is three
	''' steps per row: before the XML, after the XML and after storing. Each transmission records
	''' the report key and the writer's product. Returns the path of the last file stored, or
	''' Nothing if none.
	''' </summary>
	Friend Shared Function ReportingBbk_AUSWI(ByVal DataBlock As clDataBlock, ByVal oKopf As clRowData, ByVal oGesellschaft As clRowData, ByVal oKonzern As clRowData, ByVal arrBestandteile() As clRowData, ByVal strPath As String, Optional ByVal oProgress As clProgressCallback = Nothing) As String
		Dim nDateinummer As Integer = clReporting.GetDateinummer(DataBlock.GetRow(xtbl.MK.Table))
		Dim strResult As String = Nothing
		If oProgress Is Nothing Then
			oProgress = New clProgressCallback(1)
		End If
		oProgress.ProgressMax = 3 * arrBestandteile.Length
		oProgress.ShowDialog()

		oProgress.SubMessage = mdGlobals._T("Erzeuge Dateien")
		Dim nCount As Integer = 0
		For Each rdMe As clRowData In arrBestandteile
			Dim oReporting As clReportingBBkAUSWI = New clReportingBBkAUSWI(DataBlock, oKonzern, oGesellschaft, oKopf, rdMe)
			' nCount counts rows already finished, so the label reads 0/N while the first row is
			' processed.
			oProgress.SubMessage = mdGlobals._TF("Erzeuge Dateien {0}/{1}", nCount, arrBestandteile.Length)
			If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
				Do While IO.File.Exists(strPath & oReporting.GetFilename)
					nDateinummer += 1
					oKopf.SetFieldData("Q3803", nDateinummer)
					oReporting = New clReportingBBkAUSWI(DataBlock, oKonzern, oGesellschaft, oKopf, rdMe)
				Loop
			End If
			oProgress.Increment(1)
			Dim oTransmissionFile = oReporting.GetXMLAsync(oProgress).Result
			oProgress.Increment(1)
			If oTransmissionFile IsNot Nothing Then
				oTransmissionFile.MeldungsID = rdMe.Key
				oTransmissionFile.Produkt = oReporting.MeldungsTeil.Produkt
				oTransmissionFile.File.DMSType = "Reporting_AUSWI"
				oTransmissionFile.FileName = oReporting.GetFilename
				oTransmissionFile.FileType = "xml"
				' Unlike the InvV and AWZEL writers, the file name is already part of the path
				' given to FillFIData, which then keeps it as FilePath.
				strResult = clReporting.FillFIData(DataBlock, oTransmissionFile, mdTools.MakeExportPath(strPath & oReporting.GetFilename))
			End If
			nCount += 1
			oProgress.Increment(1)
		Next
		oProgress.Done(True)
		oProgress.Dispose()
		Return strResult
	End Function

	''' <summary>
	''' Sets Q3803, then clReportingCRS builds all files at once; oAncestorFile and oPatchType
	''' describe a follow-up submission when CreateDatei started from a C6 transmission. An empty
	''' list returns String.Empty, which CreateDatei treats as nothing written. Each file is tagged
	''' Reporting_CRS and stored by FillFIData under the same folder; a cancel stops further files
	''' but keeps those already stored. oProgressParam is used only while generating, and storing
	''' has its own dialog. Returns the last stored path.
	''' </summary>
	Friend Shared Function ReportingCrs(ByVal DataBlock As clDataBlock, ByVal oKopf As clRowData, ByVal oGesellschaft As clRowData, ByVal oKonzern As clRowData, ByVal arrBestandteile() As clRowData, ByVal strPath As String, ByVal oAncestorFile As clFileTransmission, ByVal oPatchType As eAgentur.Meldewesen.mdReporting.enSubmissionType, Optional ByVal oProgressParam As clProgressCallback = Nothing) As String
		oKopf.SetFieldData("Q3803", GetDateinummer(oKopf))
		Dim oReporting As clReportingCRS = New clReportingCRS(DataBlock, oKonzern, oGesellschaft, oKopf, arrBestandteile, oAncestorFile, oPatchType)
		Dim lstFiles = oReporting.GetFilesAsync(oProgressParam).Result
		Dim strResult As String = Nothing
		If lstFiles.Count = 0 Then Return String.Empty
		Using oProgress As clProgressCallback = New clProgressCallback(lstFiles.Count)
			oProgress.ShowDialog()
			oProgress.SubMessage = "Erzeuge Datei"
			For Each oTransmissionFile In lstFiles
				If oTransmissionFile IsNot Nothing Then
					oTransmissionFile.File.DMSType = "Reporting_CRS"
					strResult = clReporting.FillFIData(DataBlock, oTransmissionFile, mdTools.MakeExportPath(strPath))
					oProgress.Increment(1)
					If oProgress.UserTerminated Then Exit For
				End If
			Next
		End Using

		Return strResult
	End Function

	''' <summary>
	''' Same flow as ReportingCrs, using clReportingFATCA's synchronous GetFiles and DMS type
	''' Reporting_FATCA. It also saves the header after storing, so Q3803 is persisted even when
	''' every list entry was Nothing and CreateDatei skips its own save.
	''' </summary>
	Friend Shared Function ReportingFATCA(ByVal DataBlock As clDataBlock, ByVal oKopf As clRowData, ByVal oGesellschaft As clRowData, ByVal oKonzern As clRowData, ByVal arrBestandteile() As clRowData, ByVal strPath As String, ByVal oAncestorFile As clFileTransmission, ByVal oPatchType As eAgentur.Meldewesen.mdReporting.enSubmissionType) As String
		oKopf.SetFieldData("Q3803", GetDateinummer(oKopf))
		Dim lstFiles = New clReportingFATCA(DataBlock, oKonzern, oGesellschaft, oKopf, arrBestandteile, oAncestorFile, oPatchType).GetFiles
		Dim strResult As String = Nothing
		If lstFiles.Count = 0 Then Return String.Empty
		Using oProgress As clProgressCallback = New clProgressCallback(lstFiles.Count)
			oProgress.ShowDialog()
			oProgress.SubMessage = "Erzeuge Datei"
			For Each oTransmissionFile In lstFiles
				If oTransmissionFile IsNot Nothing Then
					oTransmissionFile.File.DMSType = "Reporting_FATCA"
					strResult = clReporting.FillFIData(DataBlock, oTransmissionFile, mdTools.MakeExportPath(strPath))
					oProgress.Increment(1)
					If oProgress.UserTerminated Then Exit For
				End If
			Next
		End Using
		oKopf.Save(DataBlock)
		Return strResult
	End Function

	''' <summary>
	''' Asks which parts to create: 1000 is the AIFM file plus AIF files for all reports, 4000 is
	''' AIFM plus selected reports, 2000 is the AIFM file only, 3000 is AIF files for selected
	''' reports only, and 9000 aborts. Reports are offered for selection only when there is more
	''' than one. ESMA_LI and ESMA_LU headers get one AIF file per report, other types one combined
	''' file. Each file goes through WriteAIFMDDocumentAsync; successes are collected in oResult and
	''' failures in oResult2, and the error summary at the end decides whether to abort. Returns the
	''' last path the writer produced.
	''' </summary>
	Public Shared Function ReportingAIFMD(ByVal DataBlock As clDataBlock, ByVal oKopf As clRowData, ByVal oGesellschaft As clRowData, ByVal oKonzern As clRowData, ByVal arrBestandteile() As clRowData, ByVal strPath As String, Optional ByVal nUserChoise As Integer = 0, Optional colReports As List(Of clRowIdentifier) = Nothing, Optional ByVal oProgress As clProgressCallback = Nothing) As String

		Dim strEsmaType As String = oKopf.FieldData("Q3815").ValueString
		oKopf.SetFieldData("Q3803", GetDateinummer(oKopf))
		Dim blnExportOnlyAifmd As Boolean = False
		Dim blnExportOnlyAifms As Boolean = False
		Dim nSelectionResult As Integer = 0
		Dim oReportfile As clFile = Nothing

		nSelectionResult = mdTools.ShowInfo(Nothing, mdGlobals._T("Dateierzeugung"), mdGlobals._T("Wollen Sie die Datei/en erzeugen?"), Nothing, Nothing, New String() {mdGlobals._Option("Ja alle (AIFM + AIF)", 1000), mdGlobals._Option("Ja (AIFM + AIF Datei/en (Auswahl))", 4000), mdGlobals._Option("AIFM (Nur AIFM)", 2000), mdGlobals._Option("AIF (Nur AIF-Datei/en (Auswahl))", 3000), mdGlobals._Option("Abbruch", 9000)})

		If nSelectionResult = 9000 Then
			Return Nothing
		ElseIf nSelectionResult = 2000 Then
			blnExportOnlyAifmd = True
			' The empty array also keeps the AIF branch below from running, through its Length
			' check.
			arrBestandteile = {}
		ElseIf nSelectionResult = 3000 OrElse nSelectionResult = 4000 Then
			If nSelectionResult = 3000 Then blnExportOnlyAifms = True
			If arrBestandteile.Length > 1 Then
				arrBestandteile = GetMultiValueBoxForReports(DataBlock, oKopf)
				' Cancelling the selection or choosing nothing returns Nothing before any folder
				' or file is touched.
				If arrBestandteile Is Nothing OrElse arrBestandteile.Length = 0 Then Return Nothing
			End If
		End If

		Dim oReporting = New clReportingAIFMD(DataBlock, oKonzern, oGesellschaft, oKopf, arrBestandteile)
		Dim oErrors As New Dictionary(Of String, String)

		Dim strZipExtension = ".zip"
		' ESMA_DE headers get a gzip archive appended to the full XML name; other types get a zip
		' archive that replaces ".xml" (see WriteAIFMDDocumentAsync).
		If strEsmaType = ESMA_DE Then
			strZipExtension = ".gz"
		End If

		Dim oResult As New List(Of clFileTransmission)
		Dim oResult2 As New List(Of clFileTransmission)

		If oProgress Is Nothing Then
			oProgress = New clProgressCallback(3)
		End If

		oProgress.ShowDialog()
		oProgress.SubMessage = mdGlobals._T("Erstelle Dateien")

		Dim strOldPath As String
		If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
			' A subfolder named by GetDateinummer is added. That call reads the Q3803 already set
			' above, so a stored Q3803 of 4 puts the files into folder "6" while the header
			' carries 5.
			strPath &= GetDateinummer(oKopf) & IO.Path.DirectorySeparatorChar
			If Not IO.Directory.Exists(strPath) Then IO.Directory.CreateDirectory(strPath)
		End If
		' strOldPath keeps this folder, because strPath is overwritten with each path
		' WriteAIFMDDocumentAsync returns; AIF file paths are built from strOldPath.
		strOldPath = strPath

		oProgress.Increment(1)

		' All transmission rows, report links and header saves from every part are gathered in
		' oBulkSave and stored together after the last file.
		Dim oBulkSave = New clRowObjectsBulk
		Dim oTransmissionFile As clFileTransmission = Nothing

		If Not blnExportOnlyAifms Then
			' The AIFM part is built from all chosen reports. oErrors is shared by every GetXML
			' call and collects the messages shown in the final summary.
			oTransmissionFile = oReporting.GetXML("AIFM", strPath, oErrors)
			oTransmissionFile.FileName = oReporting.GetFilename("AIFM", oTransmissionFile, "", "xml")
			oTransmissionFile.FileType = "xml"
			oTransmissionFile.FilePath = strPath & oTransmissionFile.FileName
			' oReportfile is passed in and taken back from the result. As a result, the archive
			' question and the report print happen for the first written file only, and later
			' files just link that report.
			Dim objWriteResult = WriteAIFMDDocumentAsync(DataBlock, oTransmissionFile, oTransmissionFile.FileName, oErrors, strZipExtension, oBulkSave, oKopf, oReportfile).Result
			If objWriteResult IsNot Nothing Then

				strPath = objWriteResult.Item1
				oReportfile = objWriteResult.Item2

				' An empty returned path counts as a failure. On success the header's save joins
				' the bulk, so Q3803 and Q3804 are stored together with the files.
				If mdTools.IsNotEmpty(strPath) Then
					oResult.Add(oTransmissionFile)
					oKopf.SaveBulk(oBulkSave)
				Else
					oResult2.Add(oTransmissionFile)
				End If
			Else
				oResult2.Add(oTransmissionFile)
			End If
		End If

		If arrBestandteile IsNot Nothing AndAlso arrBestandteile.Length > 0 AndAlso blnExportOnlyAifmd = False Then
			' For ESMA_LI and ESMA_LU each report gets its own writer over a one-element array.
			' Its Q0500 value is passed to GetXML and GetFilename, giving one AIF file per report.
			If strEsmaType.IsAnyOfCI(ESMA_LI, ESMA_LU) Then

				For i As Integer = 0 To arrBestandteile.Length - 1

					#Region "Dateinamen Fonds"
					Dim arrbestandteilesingle(0) As clRowData
					arrbestandteilesingle(0) = arrBestandteile(i)
					Dim oReportingnew = New clReportingAIFMD(DataBlock, oKonzern, oGesellschaft, oKopf, arrbestandteilesingle)

					Dim rdMETEM = arrBestandteile(i).FieldData("Q0500").ValueString
					If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
						' File.Exists is false for a folder path, so CreateDirectory is called for
						' every report; it does nothing when the folder already exists.
						If Not IO.File.Exists(strPath) Then IO.Directory.CreateDirectory(strPath)
					End If

					#End Region

					oProgress.Increment(1)
					oTransmissionFile = oReportingnew.GetXML("AIF", strPath, oErrors, rdMETEM)
					oTransmissionFile.FileName = oReportingnew.GetFilename("AIF", oTransmissionFile, rdMETEM, "xml")
					oTransmissionFile.FileType = "xml"

					oTransmissionFile.FilePath = strOldPath & oTransmissionFile.FileName

					oProgress.Increment(1)
					Dim objWriteResult = WriteAIFMDDocumentAsync(DataBlock, oTransmissionFile, oTransmissionFile.FileName, oErrors, strZipExtension, oBulkSave, oKopf, oReportfile).Result

					If objWriteResult IsNot Nothing Then
						strPath = objWriteResult.Item1
						oReportfile = objWriteResult.Item2
						If mdTools.IsNotEmpty(strPath) Then
							oKopf.SaveBulk(oBulkSave)

							oResult.Add(oTransmissionFile)
						Else
							oResult2.Add(oTransmissionFile)
						End If
					Else
						oResult2.Add(oTransmissionFile)
					End If

					oProgress.Increment(1)

				Next
			Else
				' Other ESMA types write a single AIF file covering all chosen reports.
				oTransmissionFile = oReporting.GetXML("AIF", strPath, oErrors)
				oTransmissionFile.FileName = oReporting.GetFilename("AIF", oTransmissionFile, "", "xml")
				oTransmissionFile.FileType = "xml"
				oTransmissionFile.FilePath = strOldPath & oTransmissionFile.FileName
				oProgress.Increment(1)
				Dim objWriteResult = WriteAIFMDDocumentAsync(DataBlock, oTransmissionFile, oTransmissionFile.FileName, oErrors, strZipExtension, oBulkSave, oKopf, oReportfile).Result
				If objWriteResult IsNot Nothing Then
					strPath = objWriteResult.Item1
					oReportfile = objWriteResult.Item2
					If mdTools.IsNotEmpty(strPath) Then
						oResult.Add(oTransmissionFile)
						oKopf.SaveBulk(oBulkSave)
					Else
						oResult2.Add(oTransmissionFile)
					End If
				Else
					oResult2.Add(oTransmissionFile)
				End If

				oProgress.Increment(1)
			End If
		End If

		' Stored once for all parts and before the error summary, so an abort thrown below does
		' not undo rows already saved.
		oBulkSave.Save(DataBlock)
		oProgress.Done(True)

		' With collected errors and no written file, the run aborts. It first shows all errors
		' when a failed file carries an Errortext, otherwise a short hint. With written and failed
		' files, the message tells whether some written files had no error text. When oErrors is
		' empty nothing is shown, and the folder or last path is returned.
		If oErrors.Count > 0 Then
			If oResult.Count = 0 Then
				If oResult2.Any(Function(oFile As clFileTransmission) mdTools.IsNotEmpty(oFile.Errortext)) Then
					mdTools.ShowError(mdGlobals._T("Es wurde/n keine Datei/en erzeugt" & vbCrLf & "Alle Fehler:" & vbCrLf) & String.Join(vbCrLf & vbCrLf, oErrors.Values.ToArray))
					Throw New clReportingAbortException
				End If
			End If
			If oResult.Count = 0 Then
				mdTools.ShowHint(mdGlobals._T("Es wurde/n keine Datei/en erzeugt"))
			ElseIf oResult2.Any(Function(oFile As clFileTransmission) mdTools.IsNotEmpty(oFile.Errortext)) Then
				If oResult.Any(Function(oFile As clFileTransmission) mdTools.IsEmpty(oFile.Errortext)) Then
					mdTools.ShowError(mdGlobals._T("Die Datei/en wurden mit und ohne Fehler erzeugt" & vbCrLf & "Alle Fehler:" & vbCrLf) & String.Join(vbCrLf & vbCrLf, oErrors.Values.ToArray))
				Else
					mdTools.ShowError(mdGlobals._T("Die Datei/en wurden mit Fehlern erzeugt" & vbCrLf & "Alle Fehler:" & vbCrLf) & String.Join(vbCrLf & vbCrLf, oErrors.Values.ToArray))
				End If

			End If

			If oResult.Count = 0 Then
				Throw New clReportingAbortException
			End If
		End If

		Return strPath
	End Function

	''' <summary>
	''' A follow-up submission from a C6 transmission is refused with a message and returns Nothing,
	''' so CreateDatei stores nothing and does not save the header. Otherwise this works like
	''' ReportingFATCA, using clReportingFSAK and DMS type Reporting_FSAK.
	''' </summary>
	Private Shared Function ReportingFSAK(ByVal DataBlock As clDataBlock, ByVal oKopf As clRowData, ByVal oGesellschaft As clRowData, ByVal oKonzern As clRowData, ByVal arrBestandteile() As clRowData, ByVal strPath As String, ByVal oAncestorFile As clFileTransmission, ByVal oPatchType As eAgentur.Meldewesen.mdReporting.enSubmissionType) As String
		If oAncestorFile IsNot Nothing Then
			mdTools.ShowError(_T("Eine Korrektur/Storno/Änderung ist aktuell nocht nicht möglich."))
			Return Nothing
		End If
		oKopf.SetFieldData("Q3803", GetDateinummer(oKopf))
		Dim oReporting As clReportingFSAK = New clReportingFSAK(DataBlock, oKonzern, oGesellschaft, oKopf, arrBestandteile)
		Dim lstFiles = oReporting.GetFiles
		Dim strResult As String = Nothing
		If lstFiles.Count = 0 Then Return String.Empty

		Using oProgress As clProgressCallback = New clProgressCallback(lstFiles.Count)
			oProgress.ShowDialog()
			oProgress.SubMessage = "Erzeuge Datei"
			For Each oTransmissionFile In lstFiles
				If oTransmissionFile IsNot Nothing Then
					oTransmissionFile.File.DMSType = "Reporting_FSAK"
					strResult = clReporting.FillFIData(DataBlock, oTransmissionFile, mdTools.MakeExportPath(strPath))
					oProgress.Increment(1)
					If oProgress.UserTerminated Then Exit For
				End If
			Next
		End Using
		oKopf.Save(DataBlock)
		Return strResult
	End Function

	''' <summary>
	''' clReportingInfoReg is built before Q3803 is raised, and GetFiles receives the folder and
	''' creates the files itself. FillFIData, seeing DMS type Reporting_InfoReg, skips the ".xml"
	''' suffix, the xml file type and the write, so only placement, target link and file record are
	''' handled. Returns the folder rather than a file path, or String.Empty when there are no
	''' files.
	''' </summary>
	Private Shared Function ReportingInfoReg(ByVal DataBlock As clDataBlock, ByVal oKopf As clRowData, ByVal strPath As String) As String
		Dim oReporting As clReportingInfoReg = New clReportingInfoReg(DataBlock, oKopf)
		oKopf.SetFieldData("Q3803", GetDateinummer(oKopf))
		Dim lstFiles = oReporting.GetFiles(strPath)
		If lstFiles.Count = 0 Then Return String.Empty

		For Each oTransmissionFile In lstFiles
			If oTransmissionFile IsNot Nothing Then
				oTransmissionFile.File.DMSType = "Reporting_InfoReg"
				FillFIData(DataBlock, oTransmissionFile, mdTools.MakeExportPath(strPath))
			End If
		Next
		oKopf.Save(DataBlock)
		Return strPath
	End Function

	''' <summary>
	''' Same as ReportingFSAK, using clReportingDAC6 and DMS type Reporting_DAC6. strResult starts
	''' as "", so a list holding only Nothing entries also returns an empty value, which CreateDatei
	''' treats as nothing written.
	''' </summary>
	Private Shared Function ReportingDAC6(ByVal DataBlock As clDataBlock, ByVal oKopf As clRowData, ByVal oGesellschaft As clRowData, ByVal oKonzern As clRowData, ByVal arrBestandteile() As clRowData, ByVal strPath As String, ByVal oAncestorFile As clFileTransmission, ByVal oPatchType As eAgentur.Meldewesen.mdReporting.enSubmissionType) As String
		If oAncestorFile IsNot Nothing Then
			mdTools.ShowError(_T("Eine Korrektur/Storno/Änderung ist aktuell nicht möglich."))
			Return Nothing
		End If
		oKopf.SetFieldData("Q3803", GetDateinummer(oKopf))
		Dim oReporting As clReportingDAC6 = New clReportingDAC6(DataBlock, oKonzern, oGesellschaft, oKopf, arrBestandteile)
		Dim lstFiles = oReporting.GetFiles
		Dim strResult As String = ""
		If lstFiles.Count = 0 Then Return String.Empty
		Using oProgress As clProgressCallback = New clProgressCallback(lstFiles.Count)
			oProgress.ShowDialog()
			oProgress.SubMessage = ("Erzeuge Datei")
			For Each oTransmissionFile In lstFiles
				If oTransmissionFile IsNot Nothing Then
					oTransmissionFile.File.DMSType = "Reporting_DAC6"
					strResult = clReporting.FillFIData(DataBlock, oTransmissionFile, mdTools.MakeExportPath(strPath))
					oProgress.Increment(1)
					If oProgress.UserTerminated Then Exit For
				End If
			Next
		End Using
		oKopf.Save(DataBlock)
		Return strResult
	End Function

	''' <summary>
	''' Decides where a transmission is stored, links its file record to the transmission row, and
	''' writes and saves it. Names other than InfoReg get ".xml" appended when it is missing. On a
	''' real filesystem, an empty name is taken from strPath. A strPath not containing the name gets
	''' the name appended. Otherwise FilePath becomes strPath unless FilePath already holds the
	''' name. In archive storage the path comes from the file record's identifier. Returns the final
	''' FilePath.
	''' </summary>
	Friend Shared Function FillFIData(ByVal DataBlock As clDataBlock, ByRef oTransmissionFile As clFileTransmission, ByVal strPath As String, Optional strErrorPath As String = "") As String
		Dim strName = oTransmissionFile.FileName
		If oTransmissionFile.File.DMSType <> "Reporting_InfoReg" Then
			strName = If(mdTools.IsEmpty(strName) OrElse strName.Contains(".xml"), strName, strName & ".xml")

		End If

		If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
			If mdTools.IsEmpty(strName) Then
				Dim oFilename As New clFileName(mdTools.MakeExportPath(strPath))
				oTransmissionFile.FileName = oFilename.FileName
				oTransmissionFile.FileType = "xml"
			ElseIf Not strPath.Contains(strName) Then
				' A strPath with no dot and no trailing separator is treated as a folder:
				' "...\BZSt_CRS_T" and "A.xml" give "...\BZSt_CRS_T\A.xml". A strPath containing
				' any dot is joined as it stands.
				If Not strPath.Contains(".") AndAlso Not strPath.EndsWith(IO.Path.DirectorySeparatorChar) Then
					strPath &= IO.Path.DirectorySeparatorChar
				End If
				oTransmissionFile.FilePath = mdTools.MakeExportPath(strPath & strName)
			ElseIf mdTools.IsEmpty(oTransmissionFile.FilePath) OrElse Not oTransmissionFile.FilePath.Contains(strName) Then
				oTransmissionFile.FilePath = mdTools.MakeExportPath(strPath)
			End If
		Else
			' No name logic applies in archive storage; the stored name comes from
			' FormatFinalStorageFileName with the xml extension.
			oTransmissionFile.FilePath = mdTools.MakeArchivePath(clArchiveStorage.FormatFinalStorageFileName(oTransmissionFile.File.Identifier, "", "xml"))
		End If
		If oTransmissionFile.File.DMSType <> "Reporting_InfoReg" Then oTransmissionFile.File.FileType = "xml"
		' The file record points at the transmission row by table, key and owner, so the document
		' can be reached from the transmission.
		oTransmissionFile.File.TargetTable = oTransmissionFile.TableID
		oTransmissionFile.File.TargetID = oTransmissionFile.Key
		oTransmissionFile.File.TargetOwner = oTransmissionFile.Owner

		If oTransmissionFile.File.DMSType <> "Reporting_InfoReg" Then
			' InfoReg files were already created by their writer, so only their record is saved;
			' all others are written to FilePath here, with strErrorPath passed through.
			WriteAndSaveFile(oTransmissionFile, oTransmissionFile.Type, oTransmissionFile.FilePath, DataBlock, strErrorPath)
		End If

		oTransmissionFile.File.Save(DataBlock)
		Return oTransmissionFile.FilePath
	End Function

	''' <summary>
	''' Sets the transmission type before writing, so WriteFile and Save both see it, then writes to
	''' strPath with strErrorPath passed along and saves the transmission row.
	''' </summary>
	Public Shared Sub WriteAndSaveFile(ByVal oFile As clFileTransmission, ByVal oType As clFileTransmission.enTransmissionType, ByVal strPath As String, ByVal DataBlock As clDataBlock, Optional ByVal strErrorPath As String = "")
		oFile.Type = oType
		oFile.WriteFile(strPath, strErrorPath)
		oFile.Save(DataBlock)
	End Sub

	''' <summary>
	''' Next file number from header field Q3803, never below 1: a stored 0 gives 1, 4 gives 5, and
	''' -3 gives 1. Writers put the result back into Q3803 before building names.
	''' </summary>
	Public Shared Function GetDateinummer(ByVal rdMK As clRowData) As Integer
		Return mdTypes.MakeInt(Math.Max(1, rdMK.FieldData("Q3803").ValueInteger + 1))
	End Function

	''' <summary>
	''' Transliterates a string to plain Latin letters. It first round-trips through ISO-8859-1 with
	''' "!" as the replacement, so any character outside that set turns into "!". Then umlauts and ß
	''' become two-letter forms, and quotes, "!" and the listed symbols are dropped, which also
	''' removes the replaced characters. Example: "Müller &amp; Söhne" gives "Mueller &amp; Soehne",
	''' and "O'Neil" gives "ONeil". Nothing or an empty string is returned unchanged.
	''' </summary>
	Public Shared Function FixString(ByVal strIn As String) As String
		If String.IsNullOrEmpty(strIn) Then Return strIn
		' Static in a Shared method keeps one encoding instance for all calls.
		Static sc As System.Text.Encoding = System.Text.Encoding.GetEncoding("iso8859-1", New System.Text.EncoderReplacementFallback("!"), New System.Text.DecoderReplacementFallback("!"))
		Dim strResult As String = ""
		For Each c As Char In sc.GetString(sc.GetBytes(strIn))
			Select Case c
				Case "ä"c
					strResult &= "ae"
				Case "ö"c
					strResult &= "oe"
				Case "ü"c
					strResult &= "ue"
				Case "Ä"c
					strResult &= "Ae"
				Case "Ö"c
					strResult &= "Oe"
				Case "Ü"c
					strResult &= "Ue"
				Case "ß"c
					strResult &= "ss"
				Case Else
					Select Case c
						' Characters in this list fall into the empty Case and are dropped; every
						' other character is appended unchanged.
						Case """"c, "'"c, "´"c, "^"c, "!"c, "#"c, "$"c, "~"c, "£"c, "¤"c, "¥"c, "¦"c, "§"c, "¨"c, "©"c, "ª"c, "«"c, "¬"c, "®"c, "¯"c, "°"c, "±"c, "²"c, "³"c, "μ"c, "·"c, "¸"c, "¹"c, "º"c, "»"c, "¼"c, "½"c, "¾"c, "¿"c, "÷"c
						Case Else
							strResult &= c
					End Select
			End Select
		Next
		Return strResult
	End Function

    ''' <summary>
    ''' Combines header (MK) and report (ML) flags into a submission type; either row may be
    ''' Nothing, and both Nothing returns -1. New comes from Q3802 or Q0214, cancellation from
    ''' Q3834, Q0191 or a header Q3816 of "AMND", and correction from Q3835 or Q0199; with both
    ''' rows, a flag on either counts. Cancellation together with correction throws. New alone gives
    ''' 1000, new with cancellation 1050 and new with correction 1100; without new, cancellation
    ''' gives 50, correction 100 and neither 1.
    ''' </summary>
    Friend Shared Function GetSubMissionType(rdMK As clRowData, rdML As clRowData) As eAgentur.Meldewesen.mdReporting.enSubmissionType
        If rdMK Is Nothing AndAlso rdML Is Nothing Then
            Return -1
        End If
        Dim blnNew As Boolean
        Dim blnStorno As Boolean
        Dim blnKorrektur As Boolean
        If rdMK IsNot Nothing AndAlso rdML IsNot Nothing Then
            blnNew = rdMK.FieldData("Q3802").ValueBoolean OrElse rdML.FieldData("Q0214").ValueBoolean
            ' The If acts as an Or: true when either cancellation flag is set, otherwise the
            ' result of the AMND test on Q3816.
            blnStorno = If(rdMK.FieldData("Q3834").ValueBoolean OrElse rdML.FieldData("Q0191").ValueBoolean,
           True, rdMK.FieldData("Q3816").ValueString.Equals("AMND"))
            blnKorrektur = rdMK.FieldData("Q3835").ValueBoolean OrElse rdML.FieldData("Q0199").ValueBoolean
        ElseIf rdMK IsNot Nothing Then
            blnNew = rdMK.FieldData("Q3802").ValueBoolean
            blnStorno = rdMK.FieldData("Q3834").ValueBoolean OrElse rdMK.FieldData("Q3816").ValueString.Equals("AMND")
            blnKorrektur = rdMK.FieldData("Q3835").ValueBoolean
        Else
            blnNew = rdML.FieldData("Q0214").ValueBoolean
            blnStorno = rdML.FieldData("Q0191").ValueBoolean
            blnKorrektur = rdML.FieldData("Q0199").ValueBoolean
        End If
        If blnStorno AndAlso blnKorrektur Then
            Throw New mimevel.common.Exceptions.MimevelException(_T("Storno und Korrektur darf nicht gleichzeitig gesetzt sein."))
        End If
        If blnNew Then
            If blnStorno Then
                Return 1050
            ElseIf blnKorrektur Then
                Return 1100
            Else
                Return 1000
            End If
        Else
            If blnStorno Then
                Return 50
            ElseIf blnKorrektur Then
                Return 100
            Else
                Return 1
            End If
        End If
    End Function

	''' <summary>
	''' Creates an event of type "Bericht" on riRecipient with the report name and the current time,
	''' and adds a PDF file entry whose archive target is derived from strFileName. That target is
	''' filled either by exporting through clVBA or by running the given print job with its export
	''' name set to the target. When the job returns an error text, the error is traced and Nothing
	''' is returned without saving the event. Otherwise the event reference with its file is saved
	''' and the file returned.
	''' </summary>
	Public Shared Function ArchiveReport(ByVal DataBlock As clDataBlock, ByVal riRecipient As clRowIdentifier, ByVal strFileName As String, ByVal strReportName As String, Optional ByVal oJob As clPrintJob = Nothing) As clFile
		If riRecipient Is Nothing Then
			mdTools.ShowError(_TF("Für den Report ""{0}"" wurde kein Empfänger zum Archivieren angegeben", strReportName))
		End If
		Dim oEventRef As clEventReference = clEventReference.CreateNewEventReferenceWithEvent(DataBlock, riRecipient)
		With oEventRef.Event
			.Event = "Bericht"
			.Subject = strReportName
			.DateBegin = Date.Now
			Dim oFile = .AddNewFile
			Dim strTarget As String = oFile.GetResultingArchive(strFileName)
			oFile.File = strTarget
			oFile.DMSType = "Dokument"
			oFile.FileType = "pdf"

			If oJob Is Nothing Then
				Dim oVBA As New clVBA(DataBlock, "clReporting:ArchiveReport")
				' ExportReport returns the path it produced, which replaces the target as the file
				' entry's path.
				oFile.File = oVBA.ExportReport(strReportName, mdTools.FixPath(strTarget))
			Else
				oJob.ExportFileName = mdTools.FixPath(strTarget)
				oJob.ShowFile = False
				Dim strResult = oJob.LoadAndRunReport(ConsoleOnly)
				If mdTools.IsNotEmpty(strResult) Then
					mdTracer.Trace("Fehler beim Drucken" & vbCrLf & strResult)
					Return Nothing
				End If
				' PrintReport runs only when the report data has no "CustomExportLogic" parameter;
				' with that entry present, LoadAndRunReport alone is run.
				If oJob.ReportData Is Nothing OrElse oJob.ReportData.ParameterCache Is Nothing OrElse Not oJob.ReportData.ParameterCache.ContainsKey("CustomExportLogic") Then
					oJob.PrintReport(ConsoleOnly)
				End If
				oFile.File = oJob.ExportFileName
			End If
			oEventRef.SaveAll(DataBlock)
			Return oFile
		End With
	End Function

	''' <summary>
	''' Loads position data for one report (rdML) according to plan rdPlan and imports it. The
	''' source is a file picked by the user when bImportFile is set, otherwise the plan's P0801.
	''' P0801 may hold a statement containing SELECT, or a nine-character ID whose own P0801 (looked
	''' up by P0000) is read and decoded. CRS, FATCA and FSAK recipients import through
	''' ImportTableCheckDuplicate, all others through ImportTableGeneric, and deletions are counted
	''' in nDeleteCount.
	''' </summary>
	Public Shared Sub PostenAktualisieren(ByVal oDataBlock As clDataBlock, ByVal bImportFile As Boolean, ByVal rdML As clRowData, ByVal rdPlan As clRowData, ByVal oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights), ByVal oProgress As clProgressCallback, ByVal strRecipient As String, Optional ByRef nDeleteCount As Integer? = Nothing, Optional ByVal oFile As clFile = Nothing, Optional ByRef lstErrors As List(Of String) = Nothing, Optional ByVal bDontShowErrorMessage As Boolean = False)
		Dim strSQL = rdPlan.FieldData("P0801").ValueString.Trim
		If Not strSQL.ContainsCI("SELECT") AndAlso mdTools.IsNotEmpty(strSQL) Then
			' Any other length ends the call with a message: in a dialog when no list is given and
			' messages are not suppressed, added to lstErrors when a list is given, and traced
			' otherwise. Example: "ABC123456" is resolved, while "ABC12345" is rejected.
			If strSQL.Length <> 9 Then
				If lstErrors Is Nothing AndAlso Not bDontShowErrorMessage Then
					mdTools.ShowError(_TF("Die Datenquelle im Plan {0} ist weder eine SQL-Abfrage noch eine ID. Es können keine Daten aktualisiert werden.", rdPlan.Key & "/" & rdPlan.FieldData("P0800").ValueString))
					Return
				ElseIf lstErrors IsNot Nothing Then
					lstErrors.Add(_TF("Die Datenquelle im Plan {0} ist weder eine SQL-Abfrage noch eine ID. Es können keine Daten aktualisiert werden.", rdPlan.Key & "/" & rdPlan.FieldData("P0800").ValueString))
					Return
				Else
					mdTracer.Trace(_T("clReporting.PostenAktualisieren"), _TF("Die Datenquelle im Plan {0} ist weder eine SQL-Abfrage noch eine ID. Es können keine Daten aktualisiert werden.", rdPlan.Key & "/" & rdPlan.FieldData("P0800").ValueString))
					Return
				End If
			Else
				strSQL = mdDeEncode.Decode(mdTypes.MakeText(clDataEngine.GetDom(oDataBlock, "P0801", enDOMFunction.DOMFirst, "P0000," & strSQL)))
			End If

		End If
		Dim results As DataTable = Nothing
		If bImportFile Then
			Dim dlg = New clCommonDialog
			Dim strPath As String = ""
			' The dialog must be confirmed with an existing file. When oFile is passed, its
			' archived bytes and file type are parsed instead of the chosen file.
			If dlg.VBGetOpenFileName(strPath, , True, , , , "Excel (*.xlsx;*.csv)|*.xlsx;*.csv") AndAlso mdTools.FileExist(strPath) Then
				Dim oCSVImport = New clCSVImport
				If oFile Is Nothing Then
					oCSVImport.FileName = strPath
				Else
					oCSVImport.FileName = mdTools.FixPath(oFile.File)
					oCSVImport.ByteData = clArchiveStorage.ReadAllBytes(oFile.File)
					oCSVImport.ByteDataFileType = oFile.FileType
				End If

				oCSVImport.Parse(oDataBlock)

				results = oCSVImport.Recordset

				#Region "Anomalien aussortieren zu Spaltenbezeichnung der Meldungsteil-Daten"

				' For headers whose Q3815 contains crs, fatca or fsak (ignoring case), at most one
				' row is removed. The columns MS_Holder, MS_NaturalPerson and
				' MS_CRS_AccountBalance are checked in that order, and the first row with a
				' non-numeric value in the first column that has one is dropped. Example: a row
				' with text under MS_Holder is removed, while rows with -1 or 0 stay.
				If mdTools.IsNotEmpty(rdML.FieldData("Q06Q3").ValueString) Then
					Dim rdMK = oDataBlock.GetRow(New clRowIdentifier(rdML.FieldData("Q06Q3").ValueString, xtbl.MK.Table), False, False).FieldData("Q3815")

					If rdMK.ValueString.ContainsAnyOfCI("crs", "fatca", "fsak") Then

						Dim dr As DataRow = Nothing
						For Each strCol In New String() {"MS_Holder", "MS_NaturalPerson", "MS_CRS_AccountBalance"}
							If dr IsNot Nothing Then Exit For

							For Each col As DataColumn In CType(results, DataTable).Columns
								If col.ColumnName.EqualsCI(strCol) Then

									For Each row As DataRow In CType(results, DataTable).Rows

										If IsNumeric(row(col.ColumnName)) = False Then
											dr = row

											Exit For
										End If
									Next

									If dr Is Nothing Then Exit For

									CType(results, DataTable).Rows.Remove(dr)
									Exit For
								End If
							Next
						Next
					End If
				End If

				#End Region

				' Missing MD_MeldungID and MD_Owner columns are added with the report's key and
				' owner as default value; ImportTableCheckDuplicate requires both columns.
				If Not CType(results, DataTable).Columns.Contains("MD_MeldungID") Then CType(results, DataTable).Columns.Add(New DataColumn("MD_MeldungID", GetType(String)) With {.DefaultValue = rdML.Key})
				If Not CType(results, DataTable).Columns.Contains("MD_Owner") Then CType(results, DataTable).Columns.Add(New DataColumn("MD_Owner", GetType(String)) With {.DefaultValue = rdML.Owner})
			Else
				Return
			End If
		Else
			If mdTools.IsEmpty(strSQL) Then
				If lstErrors Is Nothing Then
					mdTools.ShowError(_TF("Die Datenquelle im Plan {0} ist leer. Es können keine Daten aktualisiert werden.", rdPlan.Key & "/" & rdPlan.FieldData("P0800").ValueString))
					Return
				Else
					Return
				End If
			End If

			' The header is read under the report's owner. Its Q3800 term feeds the query
			' parameters: @ID and @Owner come from the plan key and P0621, @ML_ID and @ML_Owner
			' from the report, @Periode is the term, and @PeriodeStart and @PeriodeEnde are the
			' yyyyMMdd dates of its first and last day.
			Dim rdMK = oDataBlock.QueryRow(New clRowIdentifier(rdML.FieldData("Q06Q3").ValueString, rdML.Owner, xtbl.MK.Table), False)
			Dim oCalcterm = New clCalcTerms(rdMK.FieldData("Q3800").ValueString)
			Dim oDataEngine = oDataBlock.GetDataEngine
			results = oDataEngine.GetDataTableFromQuery(strSQL, True, {mdGlobals.DBLayer.NewParameter("ID", rdPlan.Key), mdGlobals.DBLayer.NewParameter("Owner", rdPlan.FieldData("P0621").ValueString), mdGlobals.DBLayer.NewParameter("ML_ID", rdML.Key), mdGlobals.DBLayer.NewParameter("ML_Owner", rdML.Owner), mdGlobals.DBLayer.NewParameter("Periode", oCalcterm.Term), mdGlobals.DBLayer.NewParameter("PeriodeStart", oCalcterm.FirstDate.ToString("yyyyMMdd")), mdGlobals.DBLayer.NewParameter("PeriodeEnde", oCalcterm.LastDate.ToString("yyyyMMdd"))})
		End If

		#Region "Import"
		If strRecipient.Contains(BZSt_CRS) Then 'Enthält mehrere Module, doppelte Meldungen, die vorher gelöscht werden müssen vor Kopieren

			' Each module matches on its own account-number field: the real column name from
			' FieldMap is the account column in the data, and the field ID is what the stored rows
			' are read by.
			ImportTableCheckDuplicate(oDataBlock, oProgress, results, oRights, FieldMap("Q4114").RealFieldName, "Q4114", rdML, nDeleteCount)
		ElseIf strRecipient.Contains(BZSt_FATCA) Then

			ImportTableCheckDuplicate(oDataBlock, oProgress, results, oRights, FieldMap("Q4204").RealFieldName, "Q4204", rdML, nDeleteCount)

		ElseIf strRecipient.Contains(BZSt_FSAK) Then
			ImportTableCheckDuplicate(oDataBlock, oProgress, results, oRights, FieldMap("Q4802").RealFieldName, "Q4802", rdML, nDeleteCount)
		Else
			ImportTableGeneric(oDataBlock, oProgress, results, oRights, rdML, nDeleteCount)

		End If
		#End Region

	End Sub

	''' <summary>
	''' Imports rows that each describe an account (MD) and optionally MS items, matching them
	''' against what is already stored for the same report. MD_MeldungID, MD_Owner, the account
	''' column and MS_ExtID are required; a missing one ends the import with a message before the
	''' transaction starts. IDs are assigned in memory, and MS and MD rows of rdML that the data no
	''' longer references are deleted. Then MD rows, holder MS rows and other MS rows are imported
	''' in three passes within one transaction, and CreateCRS103 runs after the commit.
	''' </summary>
	Public Shared Sub ImportTableCheckDuplicate(ByVal DataBlock As clDataBlock, ByVal oProgress As clProgressCallback, ByVal oData As DataTable, ByVal oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights), ByVal strAccountIdColumn As String, ByVal strAccountIdFID As String, Optional ByVal rdML As clRowData = Nothing, Optional ByRef nDeleteCount As Integer? = Nothing)
		Dim AdditionalCheck As Boolean = False
		Try
			For Each Row In {"MD_MeldungID", "MD_Owner", strAccountIdColumn, "MS_ExtID"}
				If Not oData.Columns.Contains(Row) Then
					mdTools.ShowError(_TF("Die Datenquelle muss die Spalte {0} enthalten. Der Import wird abgebrochen.", Row))
					Return
				End If
			Next
			DataBlock.ExecLayer.BeginTrans()

			' With an MD_AddressID column the account key becomes account plus "_" plus address,
			' and the stored side appends Q46B0 the same way, so one account number with several
			' addresses maps to several MD rows.
			If oData.Columns.Contains("MD_AddressID") Then
				AdditionalCheck = True
			End If


			For Each Row In {"MD_ID", "MS_ID", "MS_Owner", "WB_MS_ID", "WB_MS_Owner"}
				If Not oData.Columns.Contains(Row) Then oData.Columns.Add(New DataColumn(Row, GetType(String)))
			Next

			' dictIDs caches, per report ID, a map from composite key to stored key. "account"
			' maps to the MD key, "account|ext" to the MS key of an item with Q6001 set, and
			' "account#ext" to one without, where ext is the stored Q6800. New counter keys are
			' added to the same map, so repeated rows reuse one ID. Example: account "A1", address
			' "X" and MS_ExtID "7" give MD key "A1_X" and MS key "A1_X|7".
			Dim dictIDs As New Dictionary(Of String, Dictionary(Of String, String))
			Dim dtHolders As DataTable = oData.Clone

			Dim dtNoHolders As DataTable = oData.Clone

			#Region "IDs generieren"

			Using progress = oProgress.SubProgress(oProgress.ProgressMax \ 4, "")
				'Spalten anlegen
				progress.ProgressMax = oData.Rows.Count
				For Each row As DataRow In oData.Rows
					progress.IncrementQuick(1)
					' This Return leaves the transaction open, and Finally rolls it back, so a
					' cancel imports nothing.
					If oProgress.UserTerminated Then Return
					Dim strMS_Owner = mdTypes.MakeText(row("MD_Owner"))
					row("MS_Owner") = strMS_Owner
					row("WB_MS_Owner") = strMS_Owner

					Dim strMeldID = mdTypes.MakeText(row("MD_MeldungID"))
					Dim strAddon = String.Empty


					' Both holder types are read, but only CRS103 changes the key: "CRS103" is
					' appended to the account, keeping it apart from a CRS101 account with the
					' same number.
					If oData.Columns.Contains("MS_OrganisationHolderType") AndAlso mdTypes.MakeText(row("MS_OrganisationHolderType")).IsAnyOfCI("CRS103", "CRS101") Then
						strAddon = mdTypes.MakeText(row("MS_OrganisationHolderType"))
					End If
					Dim dictLines As Dictionary(Of String, String) = Nothing
					If Not dictIDs.TryGetValue(strMeldID, dictLines) Then
						dictLines = New Dictionary(Of String, String)

						Dim sqlAccounts As New clSQLQueryNew
						sqlAccounts.From.Table = xtbl.MD.Table
						sqlAccounts.From.AddTable(xtbl.MD.Table, mdPublicEnums.JOIN_TYPE.LEFT_JOIN)
						sqlAccounts.Fields.AddRange({"Q4000", "Q4999", strAccountIdFID})

						If AdditionalCheck = True Then

							sqlAccounts.Fields.Add("Q46B0")
						End If

						sqlAccounts.Fields.AddRange({"Q6000", "Q6999", "Q6800", "Q6001"})


						sqlAccounts.Sort.Add("Q4000")
						sqlAccounts.Sort.Add("Q6000")
						sqlAccounts.Where.AddSimplePart("Q46Q0", strMeldID)

						' Hierarchical rows return each MD row of the report with its MS rows as
						' SubRows; this fills the lookup map once per report ID.
						For Each rdMDMS In sqlAccounts.GetHierarchicalRowDataList(DataBlock)
							Dim strAccNo As String = rdMDMS.FieldData(strAccountIdFID).ValueString
							If AdditionalCheck = True Then
								strAccNo &= "_" & rdMDMS.FieldData("Q46B0").ValueString
							End If
							dictLines(strAccNo) = rdMDMS.Key
							For Each rdMs In rdMDMS.SubRows
								dictLines(strAccNo & If(rdMs.FieldData("Q6001").ValueBoolean, "|", "#") & rdMs.FieldData("Q6800").ValueString) = rdMs.Key
							Next
						Next

						dictIDs(strMeldID) = dictLines

					End If

					' Built the same way as the stored keys, so that lookups hit: account column,
					' optional CRS103 suffix, then "_" plus MD_AddressID when that column exists.
					Dim strMD As String = mdTypes.MakeText(row(strAccountIdColumn)) & mdToolsPrivate.IIf(strAddon = "CRS103", strAddon, "") & If(AdditionalCheck = True, "_" & mdTypes.MakeText(row("MD_AddressID")), "")

					Dim strMDID As String = ""
					If Not dictLines.TryGetValue(strMD, strMDID) Then
						strMDID = xtbl.MD.Table.GetCounterValue(DataBlock)
						dictLines.Item(strMD) = strMDID
					End If

					row("MD_ID") = strMDID
					Dim strMS_ExtID = mdTypes.MakeText(row("MS_ExtID"))
					If mdTools.IsNotEmpty(strMS_ExtID) Then
						Dim strMSID As String = ""
						If Not dictLines.TryGetValue(strMD & "|" & strMS_ExtID, strMSID) Then
							strMSID = xtbl.MS.Table.GetCounterValue(DataBlock)
							dictLines.Item(strMD & "|" & strMS_ExtID) = strMSID
						End If
						row("MS_ID") = strMSID
						' Rows with an MS item are split by MS_Holder: -1 goes to dtHolders and 0
						' to dtNoHolders. With any other value the row reaches neither table, but
						' its MD part is still imported. ItemArray copies the values, including
						' the IDs just set.
						If Not mdTools.IsEmpty(mdTypes.MakeText(row("MS_Holder"))) Then

							Select Case mdTypes.MakeInt(row("MS_Holder"))

								Case -1
									dtHolders.Rows.Add(row.ItemArray)

								Case 0
									dtNoHolders.Rows.Add(row.ItemArray)

							End Select

						End If

					End If


					' A WB_MS_ExtID adds a second MS item under the "#" key, matching stored items
					' with Q6001 false. Its row goes to dtNoHolders, whose column map includes the
					' WB_ columns.
					If oData.Columns.Contains("WB_MS_ExtID") Then

						Dim strWBMS_ExtID = mdTypes.MakeText(row("WB_MS_ExtID"))

						If mdTools.IsNotEmpty(strWBMS_ExtID) Then


							Dim strMSWBID As String = ""


							If Not dictLines.TryGetValue(strMD & "#" & strWBMS_ExtID, strMSWBID) Then

								strMSWBID = xtbl.MS.Table.GetCounterValue(DataBlock)

								dictLines.Item(strMD & "#" & strWBMS_ExtID) = strMSWBID

							End If

							row("WB_MS_ID") = strMSWBID

							dtNoHolders.Rows.Add(row.ItemArray)

						End If


					End If
				Next
			End Using
			#End Region


			#Region "Prüfen auf leere Meldeteildaten"
			' Runs only when a report is given. MS rows of rdML's accounts whose Q6000 is neither
			' an MS_ID nor a WB_MS_ID in the data are deleted, as are MD rows whose Q4000 is not
			' an MD_ID, all inside the transaction. nDeleteCount rises only when the caller passed
			' a value, since Nothing plus one stays Nothing.
			If rdML IsNot Nothing Then

				Dim sqlMS As New clSQLQueryNew
				sqlMS.Fields.AddRange(xtbl.MS.Table.Fields)
				sqlMS.From.Table = xtbl.MS.Table
				sqlMS.From.AddTable(xtbl.MD.Table, mdPublicEnums.JOIN_TYPE.LEFT_JOIN)
				sqlMS.Where.AddSimplePart("Q46Q0", rdML.Key)

				For Each rdData As DataRow In DataBlock.GetDataEngine.GetDataTableFromQuery(sqlMS.GetSQL, True).Rows
					Dim rdMS As clRowData = DataBlock.QueryRow(New clRowData(rdData), False)

					If oData.Select("MS_ID='" & rdMS.FieldData("Q6000").ValueString & "'").Length = 0 AndAlso oData.Select("WB_MS_ID='" & rdMS.FieldData("Q6000").ValueString & "'").Length = 0 Then

						rdMS.Delete(DataBlock)
						nDeleteCount += 1

					End If
				Next

				Dim sqlMD As New clSQLQueryNew
				sqlMD.Fields.AddRange(xtbl.MD.Table.Fields)

				sqlMD.Where.AddSimplePart("Q46Q0", rdML.Key)

				For Each rdData As DataRow In DataBlock.GetDataEngine.GetDataTableFromQuery(sqlMD.GetSQL, True).Rows

					Dim rdMD As clRowData = DataBlock.QueryRow(New clRowData(rdData), False)

					If oData.Select("MD_ID='" & rdMD.FieldData("Q4000").ValueString & "'").Length = 0 Then
						rdMD.Delete(DataBlock)
						nDeleteCount += 1

					End If

				Next

			End If


			' dictMD maps every MD field whose real name is a data column. The MD key and owner
			' columns are also mapped to Q66Q4 and Q6999 for both MS passes, linking each MS row
			' to its MD row. dictMS maps MS fields by real name, and dictWBMS additionally maps
			' "WB_"-prefixed columns to the same MS fields.
			Dim dictMD As New Dictionary(Of String, String)
			Dim dictMS As New Dictionary(Of String, String)
			Dim dictWBMS As New Dictionary(Of String, String)


			For Each oField In xtbl.MD.Table.Fields
				If oData.Columns.Contains(oField.RealFieldName) Then

					dictMD(oField.RealFieldName) = oField.FieldID
					If oField.FieldID = oField.Table.KeyField.FieldID Then
						dictMS(oField.RealFieldName) = "Q66Q4"
						dictWBMS(oField.RealFieldName) = "Q66Q4"
					End If
					If oField.FieldID = oField.Table.OwnerField.FieldID Then
						dictMS(oField.RealFieldName) = "Q6999"
						dictWBMS(oField.RealFieldName) = "Q6999"
					End If
				End If
			Next

			For Each oField In xtbl.MS.Table.Fields
				If oData.Columns.Contains(oField.RealFieldName) Then
					dictMS(oField.RealFieldName) = oField.FieldID
					dictWBMS(oField.RealFieldName) = oField.FieldID
				End If

				If oData.Columns.Contains("WB_" & oField.RealFieldName) Then
					dictWBMS("WB_" & oField.RealFieldName) = oField.FieldID
				End If
			Next

			' MD rows are imported before the two MS passes that link to them through Q66Q4; each
			' pass takes a quarter of the progress range, after the quarter spent on ID
			' generation.
			clImport.ImportData(DataBlock, oRights, oData, dictMD, oProgress.SubProgress(oProgress.ProgressMax \ 4, ""), Nothing, True)

			clImport.ImportData(DataBlock, oRights, dtHolders, dictMS, oProgress.SubProgress(oProgress.ProgressMax \ 4, ""), Nothing, True)

			clImport.ImportData(DataBlock, oRights, dtNoHolders, dictWBMS, oProgress.SubProgress(oProgress.ProgressMax \ 4, ""), Nothing, True)

			#End Region
			oProgress.Done(True)

			DataBlock.ExecLayer.CommitTrans()

			' Runs after the commit, outside the transaction; an exception there propagates, and
			' Finally then finds no transaction to roll back.
			CreateCRS103(DataBlock, oData)


		Catch ex As Exception
			Throw
		Finally
			' Rolls back whenever the transaction is still open, after an exception as well as
			' after the early return on cancel.
			If DataBlock.ExecLayer.TransactionRunning Then DataBlock.ExecLayer.RollbackTrans()


		End Try
	End Sub


	''' <summary>
	''' clImport.AutoAssignColumns maps the columns to fields, and all rows are imported in one
	''' transaction without duplicate matching or deletions; Finally rolls back when the commit was
	''' not reached.
	''' </summary>
	Public Shared Sub ImportTableGeneric(ByVal oDataBlock As clDataBlock, ByVal oProgress As clProgressCallback, ByVal oData As DataTable, ByVal oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights), Optional ByVal rdML As clRowData = Nothing, Optional ByRef nDeleteCount As Integer? = Nothing)
		Try
			oDataBlock.ExecLayer.BeginTrans()


			#Region "Import"
			Dim dictAutoAssignment = clImport.AutoAssignColumns(oDataBlock, oData)
			clImport.ImportData(oDataBlock, oRights, oData, dictAutoAssignment, oProgress, Nothing, True)
			oDataBlock.ExecLayer.CommitTrans()
			#End Region

		Catch ex As Exception
			Throw
		Finally
			If oDataBlock.ExecLayer.TransactionRunning Then oDataBlock.ExecLayer.RollbackTrans()
		End Try

	End Sub

	''' <summary>
	''' For each CRS101 item (Q6007) of an imported MD row whose Q6003 is not "DE", a CRS103
	''' counterpart is ensured. When the MD row has no CRS103 item yet, it is cloned with "_CRS103"
	''' appended to Q46B0 (e.g. "H12" becomes "H12_CRS103") and saved. Then a clone of the CRS101
	''' item, re-pointed to the new MD row and typed CRS103, is saved. The CRS101 row itself is
	''' changed only in memory before cloning.
	''' </summary>
	Private Shared Sub CreateCRS103(ByVal oDataBlock As clDataBlock, ByVal oData As DataTable)


		' MD_ID was filled for every row by ImportTableCheckDuplicate, so this list holds the MD
		' keys just imported.
		Dim arrMDId = (From row As DataRow In oData.AsEnumerable Select row.Field(Of String)("MD_ID")).ToArray
		Dim sqlCRS101 As New clSQLQueryNew(xtbl.MS.Table)

		sqlCRS101.Where.AddSimplePart("Q6007", "CRS101")

		sqlCRS101.Where.Add(New clSQLQueryNew.clConditionIn("Q66Q4", arrMDId))
		sqlCRS101.Where.AddSimplePart("Q6003", "DE", mdPublicEnums.enClause_Operator.Clause_NotEqual)

		Dim lstResults As New List(Of clRowData)
		lstResults = sqlCRS101.GetRowDataList(oDataBlock)


		For Each rdMS In lstResults
			'CRS101 enthält die reguläre Meldeteilabgabe, CRS103 enthält die Unterrichtung UBO III zusätzlich zur § 93

			Dim sqlCRS = New clSQLQueryNew(xtbl.MD.Table)
			Dim sqlCRS103 = New clSQLQueryNew(xtbl.MS.Table)

			sqlCRS103.Where.AddSimplePart("Q6007", "CRS103")
			sqlCRS103.Where.AddSimplePart("Q66Q4", rdMS.FieldData("Q66Q4"))

			If sqlCRS103.GetRows(oDataBlock).Count = 0 Then

				sqlCRS.Where.AddSimplePart("Q4000", rdMS.FieldData("Q66Q4"))
				Dim rdMD As New clRowData
				rdMD = sqlCRS.GetFirstRowData(oDataBlock)
				If rdMD IsNot Nothing Then
					Dim newMD = rdMD.CloneRowForAddNew(oDataBlock)

					Dim strNewCounterpart As String = newMD.FieldData("Q46B0").ValueString & "_CRS103"
					newMD.SetFieldData("Q46B0", strNewCounterpart)

					newMD.Save(oDataBlock)
					rdMS.SetFieldData("Q66Q4", newMD.FieldData("Q4000").ValueString)
					rdMS.SetFieldData("Q6007", "CRS103")

					rdMS.CloneRowForAddNew(oDataBlock).Save(oDataBlock)


				End If


			End If

		Next

	End Sub

    ''' <summary>
    ''' Copies a report (ML) with its accounts (MD) and their items (MS) under a new header. The
    ''' clone gets a fresh counter key; if its Q0817 is set, Nothing is returned before anything is
    ''' saved. Q0199 and Q0191 are cleared, Q0213 and Q0208 emptied, and Q0813 set to false; Q0800
    ''' takes the header term when the field map knows it. Headers whose Q3815 contains the InvV
    ''' token get Q0207 nulled under the new InvV scheme, and ESMA headers get period dates,
    ''' frequency and year. MD clones are re-pointed via Q46Q0 and MS clones via Q66Q4.
    ''' </summary>
    Public Shared Function CopyMeldungsDaten(ByVal rdOldMeldungsdaten As clRowData, ByVal rdNewMeldungsKopf As clRowData, ByVal Datablock As clDataBlock) As clRowData
        Dim rdNewMeldungsDaten As clRowData
        rdNewMeldungsDaten = rdOldMeldungsdaten.CloneForAddNew(rdOldMeldungsdaten.Table.GetCounterValue(Datablock))
        If rdNewMeldungsDaten.FieldData("Q0817").ValueBoolean = True Then
            Return Nothing
        End If
        rdNewMeldungsDaten.SetFieldData("Q06Q3", rdNewMeldungsKopf.FieldData("Q3000").ValueString)
        rdNewMeldungsDaten.SetFieldData("Q0199", False)
        rdNewMeldungsDaten.SetFieldData("Q0191", False)
        rdNewMeldungsDaten.SetFieldData("Q0213", Nothing)

		If rdNewMeldungsKopf.FieldData("Q3815").ValueString.Contains(REPORTING_TOKEN_InvV) AndAlso clReportingInvV1039x.IsNewScheme(Datablock) Then
			Dim rdPlanKopf = Datablock.QueryRow(New clRowIdentifier(rdOldMeldungsdaten.FieldData("Q06P0").ValueString, xtbl.PL.Table), False)

			' INVV Sonderfall
			If rdPlanKopf Is Nothing OrElse rdPlanKopf.FieldData("P06Q2").ValueString.Contains("10390") Then
				If rdPlanKopf IsNot Nothing Then
					rdNewMeldungsDaten.SetFieldData("Q0206", clReportingInvV1039x.CheckChangeReportPart(Datablock, rdPlanKopf.FieldData("P0621").ValueString, rdPlanKopf.FieldData("P06Q2").ValueString, rdNewMeldungsDaten, rdOldMeldungsdaten))
				Else
					rdNewMeldungsDaten.SetFieldData("Q0206", False)
				End If
			End If
			rdNewMeldungsDaten.SetFieldData("Q0207", DBNull.Value)
		End If

		Dim oCalcTerms As New clCalcTerms(rdNewMeldungsKopf.FieldData("Q3800").ValueString)
		Dim dStart As Date = oCalcTerms.FirstDate
		Dim nYear As Integer = dStart.Year
		nYear.ToString()

		If FieldMap.ContainsKey("Q0800") Then rdNewMeldungsDaten.SetFieldData("Q0800", rdNewMeldungsKopf.FieldData("Q3800").ValueString)

		If rdNewMeldungsKopf.FieldData("Q3815").ValueString.StartsWith(ESMA) Then
			Dim oCalctermsEsma = New clCalcTerms(rdNewMeldungsKopf.FieldData("Q3800").ValueString)
			' A six-character term contributes its last two characters (e.g. one ending in "M3"
			' gives "M3"); any other length gives "Y1".
			Dim strFrequenz As String = If(oCalctermsEsma.Term.Length = 6, oCalctermsEsma.Term.ToString.Right(2), "Y1")

			rdNewMeldungsDaten.SetFieldData("Q0002", oCalctermsEsma.FirstDate)
			rdNewMeldungsDaten.SetFieldData("Q0003", oCalctermsEsma.LastDate)
			rdNewMeldungsDaten.SetFieldData("Q0004", strFrequenz)
			rdNewMeldungsDaten.SetFieldData("Q0005", oCalctermsEsma.FirstDate.Year)
		End If
        rdNewMeldungsDaten.SetFieldData("Q0813", False)
        rdNewMeldungsDaten.SetFieldData("Q0208", DBNull.Value)
        rdNewMeldungsDaten.Save(Datablock)

		' Accounts are found by the old report key and owner, and their items only by the old MD
		' key.
		Dim sqlMD As New clSQLQueryNew(xtbl.MD.Table)
		sqlMD.Where.AddSimplePart("Q46Q0", rdOldMeldungsdaten.Key)
		sqlMD.Where.AddSimplePart("Q4999", rdOldMeldungsdaten.Owner)



		For Each rdOldMeldungsteilDaten In sqlMD.GetRowDataList(Datablock)
			Dim rdNewMeldungsTeilDaten As clRowData
			rdNewMeldungsTeilDaten = rdOldMeldungsteilDaten.CloneForAddNew(rdOldMeldungsteilDaten.Table.GetCounterValue(Datablock))

			rdNewMeldungsTeilDaten.SetFieldData("Q46Q0", rdNewMeldungsDaten.Key)
			rdNewMeldungsTeilDaten.Save(Datablock)
			Dim oSCAccounts As New clSQLQueryNew(xtbl.MS.Table)
			oSCAccounts.Where.AddSimplePart("Q66Q4", rdOldMeldungsteilDaten.Key)
			For Each rdOldSCAccount In oSCAccounts.GetRowDataList(Datablock)

				Dim rdNewSCAccount = rdOldSCAccount.CloneForAddNew(rdOldSCAccount.Table.GetCounterValue(Datablock))
				' Points the item at Q4000 of the MD clone, which was saved just before.
				rdNewSCAccount.SetFieldData("Q66Q4", rdNewMeldungsTeilDaten.FieldData("Q4000").Value)

				rdNewSCAccount.Save(Datablock)

			Next


		Next

        Return rdNewMeldungsDaten

    End Function

    ''' <summary>
    ''' Clones a report onto another header for the BZSt modules and returns the clone's identifier.
    ''' Accounts and items are copied only when bCopyAccounts is set and the report's plan (Q06P0,
    ''' looked up under the report owner on table P0) has an empty P0801, the field
    ''' PostenAktualisieren uses as data source; otherwise the clone starts without accounts. Q0199
    ''' and Q0813 are reset, and unlike CopyMeldungsDaten, Q0191 is left as copied.
    ''' </summary>
    Public Shared Function CopyMeldungsDatenBZSt(ByVal oDataBlock As clDataBlock, ByVal rdOldMeldungsdaten As clRowData, ByVal rdNewMeldungsdaten As clRowData, Optional ByVal bCopyAccounts As Boolean = True) As clRowIdentifier
        Dim rdClonedMeldungsDaten As clRowData
        rdClonedMeldungsDaten = rdOldMeldungsdaten.CloneForAddNew(rdOldMeldungsdaten.Table.GetCounterValue(oDataBlock))
        rdClonedMeldungsDaten.SetFieldData("Q06Q3", rdNewMeldungsdaten.Key)
        rdClonedMeldungsDaten.SetFieldData("Q0199", False)
        If FieldMap.ContainsKey("Q0800") Then rdClonedMeldungsDaten.SetFieldData("Q0800", rdNewMeldungsdaten.FieldData("Q3800").ValueString)
        If rdClonedMeldungsDaten.ContainsField("Q06P0") Then
            Dim rdOldPlanKopf As clRowData = oDataBlock.QueryRow(New clRowIdentifier(rdClonedMeldungsDaten.FieldData("Q06P0").ValueString, rdClonedMeldungsDaten.Owner, "P0"), False)
            If rdOldPlanKopf IsNot Nothing Then
                If mdTools.IsEmpty(rdOldPlanKopf.FieldData("P0801").ValueString) Then
                    If bCopyAccounts = True Then
                        Dim oMeldungTeile As New clSQLQueryNew(xtbl.MD.Table)
                        oMeldungTeile.Where.AddSimplePart("Q46Q0", rdOldMeldungsdaten.FieldData("Q0000").ValueString)
                        For Each rdOldMeldungsTeilDaten In oMeldungTeile.GetRowDataList(oDataBlock)
                            Dim rdNewMeldungsTeilDaten = rdOldMeldungsTeilDaten.CloneRowForAddNew(oDataBlock)
                            Dim oSCAccounts As New clSQLQueryNew(xtbl.MS.Table)
                            oSCAccounts.Where.AddSimplePart("Q66Q4", rdOldMeldungsTeilDaten.Key)
                            For Each rdOldSCAccount In oSCAccounts.GetRowDataList(oDataBlock)
                                ' Items are saved first, pointing at the key the MD clone received
                                ' from CloneRowForAddNew; the MD clone is then re-pointed to the
                                ' new report and saved.
                                Dim rdNewSCAccount = rdOldSCAccount.CloneRowForAddNew(oDataBlock)
                                rdNewSCAccount.SetFieldData("Q66Q4", rdNewMeldungsTeilDaten.Key)
                                rdNewSCAccount.Save(oDataBlock)
                            Next
                            rdNewMeldungsTeilDaten.SetFieldData("Q46Q0", rdClonedMeldungsDaten.Key)

                            rdNewMeldungsTeilDaten.Save(oDataBlock)
                        Next
                    End If
                End If
            End If
        End If
        rdClonedMeldungsDaten.SetFieldData("Q0813", False)

        rdClonedMeldungsDaten.Save(oDataBlock)
        Return rdClonedMeldungsDaten.Identifier
    End Function

	''' <summary>
	''' Returns a header for term strTermNew. For AWS, CRS, FATCA, DAC6, FSAK and InfoReg headers
	''' (by Q3815), an existing header with the same term, type, company Q362A and owner is reused
	''' as it is; query errors are only traced. Otherwise the header is cloned, its stored file path
	''' Q3804 and flags Q3834 and Q3802 are cleared, ESMA headers get new period fields, and all MI
	''' rows of the old header are copied onto the clone.
	''' </summary>
	Public Shared Function CopyMeldungsKopf(oDataBlock As clDataBlock, ByVal oOldMeldungsKopf As clRowData, ByVal strTermNew As String, Optional ByVal oProgress As clProgressCallback = Nothing) As clRowData
		Dim oResult As clRowData = Nothing
		If oOldMeldungsKopf.FieldData("Q3815").ValueString.ContainsAnyOf(BBk_AWS, REPORTING_TOKEN_CRS, REPORTING_TOKEN_FATCA, BZSt_DAC6, BZSt_FSAK, BaFin_InfoReg) Then
			Try
				Dim oSQL As New clSQLQueryNew(xtbl.MK.Table)
				oSQL.Where.AddSimplePart("Q3800", strTermNew)
				oSQL.Where.AddSimplePart("Q3815", oOldMeldungsKopf.FieldData("Q3815"))
				oSQL.Where.AddSimplePart("Q362A", oOldMeldungsKopf.FieldData("Q362A"))
				oSQL.Where.AddSimplePart("Q3999", oOldMeldungsKopf.Owner)
				oSQL.MaxRecords = 1
				oResult = oDataBlock.DataEngine.GetRowDataFromQuery(oSQL)
			Catch ex As Exception
				mdTracer.Trace(ex.ToString)
			End Try
		End If
		If oResult Is Nothing Then
			oResult = oOldMeldungsKopf.CloneForAddNew(oOldMeldungsKopf.Table.GetCounterValue(oDataBlock))
			' The same term keeps counting file numbers, while a new term resets Q3803 to 0 so
			' that GetDateinummer starts again at 1. Example: a stored 3 copied into its own term
			' gives 4, and into another term gives 0.
			If strTermNew = oOldMeldungsKopf.FieldData("Q3800").ValueString Then
				oResult.SetFieldData("Q3803", oOldMeldungsKopf.FieldData("Q3803").ValueInteger + 1)
			Else
				oResult.SetFieldData("Q3803", 0)
			End If
			oResult.SetFieldData("Q3800", strTermNew)
			oResult.SetFieldData("Q3804", Nothing)
			oResult.SetFieldData("Q3834", False)
			oResult.SetFieldData("Q3802", False)
			If oResult.FieldData("Q3815").ValueString.StartsWith(ESMA) Then
				Dim oCalcterms = New clCalcTerms(strTermNew)
				Dim strFrequenz As String = If(oCalcterms.Term.Length = 6, oCalcterms.Term.ToString.Right(2), "Y1")

				oResult.SetFieldData("Q3818", oCalcterms.FirstDate)
				oResult.SetFieldData("Q3819", oCalcterms.LastDate)
				oResult.SetFieldData("Q3820", strFrequenz)
				oResult.SetFieldData("Q3821", oCalcterms.FirstDate.Year)
			End If
			oResult.Save(oDataBlock)
			If oProgress IsNot Nothing Then
				oProgress.Increment(1, _T("Kopiere Meldungskopfdetails"))
			End If
			Try
				Dim sqlMI As New clSQLQueryNew(enSqlFlags.None)
				sqlMI.Fields.AddRange(xtbl.MI.Table.Fields)
				sqlMI.Where.AddSimplePart("Q56Q3", oOldMeldungsKopf.Key)
				sqlMI.Where.AddSimplePart("Q5999", oOldMeldungsKopf.Owner)
				For Each rdMI In sqlMI.GetRowDataList(oDataBlock)
					Dim rdMINEW As clRowData = rdMI.CloneForAddNew(rdMI.Table.GetCounterValue(oDataBlock))
					rdMINEW.SetFieldData("Q56Q3", oResult.Key)
					rdMINEW.Save(oDataBlock)
				Next
			Catch ex As Exception
				mdTracer.Trace(ex.ToString)
			End Try
		End If
        Return oResult
    End Function

	''' <summary>
	''' Refetches plan position values for the current header, for InvV, AWZEL and AUSWI only; other
	''' tokens throw NotImplementedException. The before-recalculation event may abort with
	''' clReportingAbortException, giving False. The user picks all (1000), a selection (2000, not
	''' offered for AUSWI), only empty values (3000) or abort (9000). For each chosen report with a
	''' plan, positions are loaded with their period bookings and filled by WerteAbfragen into one
	''' bulk, saved unless cancelled. Returns True on completion, and False on abort or when no
	''' report exists.
	''' </summary>
	Public Shared Function RecalculateReportingValues(ByVal DataBlock As clDataBlock, ByVal strToken As String, Optional ByRef lstFeedback As List(Of String) = Nothing, Optional ByVal oProgress As clProgressCallback = Nothing) As Boolean

		If Not strToken.IsAnyOf(REPORTING_TOKEN_InvV, REPORTING_TOKEN_AWZEL, REPORTING_TOKEN_AUSWI) Then
			Throw New NotImplementedException(_TF("Die Funktion kann für das Modul {0} aktuell nicht genutzt werden", strToken))
		End If
		Try
			DataChangeEventMgr.eAgenturEvent(DataBlock, clDataChangeEventMgr.enAction.enBeforeReportingValueRecalculation)

		Catch exAbort As clReportingAbortException
			Return False
		End Try

		Dim lstRueckfrage As New List(Of String)
		lstRueckfrage.Add(_T("Ja") & "|" & CStr(1000))
		If strToken <> REPORTING_TOKEN_AUSWI Then lstRueckfrage.Add(_T("Auswahl") & "|" & CStr(2000))
        lstRueckfrage.Add(_T("Nur leere Werte") & "|" & CStr(3000))
		lstRueckfrage.Add(_T("Abbruch") & "|" & CStr(9000))
		Dim nErg As Integer = 1000


        nErg = mdTools.ShowInfo(mdForm.GetRunningMainForm(),
                                _T("Werte abrufen"),
                                _T("Sollen die Werte abgefragt werden?" & vbCrLf & "Bestehende Werte werden überschrieben."),
                                Nothing, Nothing,
                                lstRueckfrage.ToArray)
        If mdForm.GetRunningMainForm.DataExplorer.Dirty Then
            mdForm.GetRunningMainForm.DataExplorer.NotifyBeforeSelChange()
        End If

        If nErg = 9000 Then Return False

		Dim rdMK As clRowData = DataBlock.Rows(xtbl.MK.Table)
        Dim rdQ3 As clRowData = DataBlock.GetRow("Q3", False)

        Dim sqlMLOfMK As New clSQLQueryNew(xtbl.ML.Table)
        sqlMLOfMK.Fields.AddRange(xtbl.ML.Table.Fields)
        sqlMLOfMK.Where.AddSimplePart("Q06Q3", rdQ3.Key)
		' AUSWI is limited to the single report currently shown, through Q0000 of the data block.
		If strToken = REPORTING_TOKEN_AUSWI Then
			sqlMLOfMK.Where.AddSimplePart("Q0000", DataBlock("Q0000").ValueString)
		End If
		Dim arrML = sqlMLOfMK.GetRowDataList(DataBlock).ToArray

		If arrML Is Nothing OrElse arrML.Length = 0 Then Return False
        If nErg = 2000 Then


			' The selection result is only checked for emptiness; the query gets an OR of the
			' chosen identifiers and is run again below.
			arrML = GetMultiValueBoxForReports(DataBlock, rdMK)
			If arrML Is Nothing OrElse arrML.Length = 0 Then Return False

			Dim lstIdSelectedML As New List(Of clRowIdentifier)
			lstIdSelectedML.AddRange(arrML.Select(Function(row As clRowData) row.Identifier))
			Dim orClause = New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)
			For Each oRI As clRowIdentifier In lstIdSelectedML
				orClause.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oRI))
			Next
			sqlMLOfMK.Where.Parts.Add(orClause)
		End If


		Dim lstSelectedML As List(Of clRowData) = sqlMLOfMK.GetRows(DataBlock)

		Dim oProgress2 As clProgressCallback
		' A standalone run gets its own dialog sized to the report count. Inside a caller's
		' progress this run is one sub-step, and a caller that was already cancelled ends it with
		' False.
		If oProgress Is Nothing Then
			oProgress2 = New clProgressCallback(lstSelectedML.Count)
		Else
			If oProgress.UserTerminated Then Return False
			oProgress2 = oProgress.SubProgress(1, _T("Schritt 2/4 Werte abfragen"))
		End If
		Using oProgress2

			oProgress2.ShowDialog()
			oProgress2.Start()
			oProgress2.SubMessage = _T("Werte abrufen")
			Dim oBulk As New clRowObjectsBulk
			For Each rdML In lstSelectedML
				If oProgress2.UserTerminated Then
					If oProgress IsNot Nothing Then oProgress.Terminate()
					Return False
				End If

				If Not rdML.FieldData("Q06P0").Empty Then
					Dim sqlPP = New clSQLQueryNew(xtbl.PP.Table)

					' Positions (PP) are inner-joined through PN, PL, ML and MK, and booking rows
					' (BD) are left-joined with a join filter keeping only 60005 dates inside the
					' header term, so positions without a booking in the period still come back
					' with empty BD fields.
					For Each oT In {xtbl.PN.Table, xtbl.PL.Table, xtbl.ML.Table, xtbl.MK.Table}

						sqlPP.From.AddTable(oT, mdPublicEnums.JOIN_TYPE.INNER_JOIN)

					Next

					sqlPP.From.AddTable(xtbl.BD.Table, mdPublicEnums.JOIN_TYPE.LEFT_JOIN)

					Dim oCalcTerm = New clCalcTerms(rdQ3.FieldData("Q3800").ValueString)
					Dim oFilter As New clSQLQueryNew.clConditionBetween("60005", oCalcTerm.FirstDate, oCalcTerm.LastDate)
					sqlPP.From.Joins("60").JoinFilter.Parts.Add(oFilter)

					sqlPP.Where.AddSimplePart("P0000", rdML.FieldData("Q06P0").ValueString)
					sqlPP.Where.AddSimplePart("Q3000", rdQ3.Key)
					WerteAbfragen(DataBlock, nErg, sqlPP, oBulk, oProgress2)
				End If
				oProgress2.Increment(1)
			Next

			' A cancel inside the loop returns False before this line; this check covers a cancel
			' during the last report, so the bulk is stored only after a full run.
			If Not oProgress2.UserTerminated Then oBulk.Save(DataBlock)
		End Using
		mdForm.GetRunningMainForm.DataExplorer.ReselectItem(True)
		If lstFeedback Is Nothing Then
			mdTools.ShowInfo(_T("Werte abrufen"), _T("Die Werte wurden erfolgreich abgerufen."))
		Else
			lstFeedback.Add(_T("Die Werte wurden erfolgreich abgerufen."))
		End If
		Return True
	End Function

    Public Shared Function GetSqlParams(ByVal CalcTerm As clCalcTerms, ByVal oMeldungsKopfID As clRowIdentifier, ByVal strProdukt As String, Optional ByVal oMeldungID As clRowIdentifier = Nothing) As System.Data.Common.DbParameter()
        Dim oParameters As New List(Of System.Data.Common.DbParameter)
        oParameters.Add(mdGlobals.DBLayer.NewParameter("von", CalcTerm.FirstDate.ToString("yyyyMMdd")))
        oParameters.Add(mdGlobals.DBLayer.NewParameter("bis", CalcTerm.LastDate.ToString("yyyyMMdd")))
        oParameters.Add(mdGlobals.DBLayer.NewParameter("vonVM", CalcTerm.FirstDate.AddMonths(-1).ToString("yyyyMMdd")))

        oParameters.Add(mdGlobals.DBLayer.NewParameter("MeldungsKopfID", oMeldungsKopfID.Key))
		If oMeldungID IsNot Nothing Then
            oParameters.Add(mdGlobals.DBLayer.NewParameter("MeldungsID", oMeldungID.Key))
        End If

        oParameters.Add(mdGlobals.DBLayer.NewParameter("Produkt", strProdukt))
        oParameters.Add(mdGlobals.DBLayer.NewParameter("Zeitraum", CalcTerm.Term))
        Return oParameters.ToArray

    End Function

    ''' <summary>
    ''' Computes a value per position and writes it to a booking row. Mode 3000 skips positions
    ''' whose 60004 is already above zero, and positions without P1820 are skipped. P1819 decides
    ''' how P1820 is used: SQL runs it as a scalar query, and the three SX modes build a sum of
    ''' database functions over account numbers. A failed query is shown and leaves no value, so
    ''' nothing is written. An error in one position is shown, and the loop moves on to the next.
    ''' </summary>
    Private Shared Sub WerteAbfragen(ByVal oDataBlock As clDataBlock, ByVal nErg As Integer, ByVal oPPQuery As clSQLQueryNew, ByVal oBulk As clRowObjectsBulk, ByVal oProgress As clProgressCallback)
        Dim bUseActive As Boolean = nErg = 3000

		For Each oPP As clRowData In oPPQuery.GetRowDataList(oDataBlock)
            Try
                oProgress.Increment(0, oPP.Owner & " | " & oPP.FieldData("P1800").ValueString)
                If bUseActive Then
					If Not oPP.FieldData("60004").Empty AndAlso oPP.FieldData("60004").ValueDecimalNullable > 0 Then
						Continue For
					End If
				End If
                If mdTools.IsEmpty(oPP.FieldData("P1820").ValueString) Then Continue For
				Dim dblResult As Decimal? = Nothing
                ' The position's report (Q0000 on the ML table) is what GetSqlParams receives as
                ' identifier, so @MeldungsKopfID carries this report key; @Produkt comes from
                ' P1999.
                Dim rdKI As New clRowIdentifier(oPP.FieldData("Q0000").ValueString, xtbl.ML.Table)
				Select Case oPP.FieldData("P1819").ValueString.ToUpper
					Case "SQL"
                        Dim oResult As Object
                        Dim oSQL_Query = oPP.FieldData("P1820").ValueString
                        Try
							oResult = oDataBlock.GetDataEngine.ExecLayer.ExecuteScalarThrowingErrors(oSQL_Query, GetSqlParams(New clCalcTerms(oPP.FieldData("Q3800").ValueString), rdKI, oPP.FieldData("P1999").ValueString))
							dblResult = If(oResult Is DBNull.Value OrElse oResult Is Nothing, 0, mdTypes.MakeDecimal(oResult))
                        Catch ex As Exception
                            mdTools.ShowError(ex, "Die Abfrage konnte nicht ausgeführt werden." & vbCrLf & oSQL_Query)
                        End Try

                    Case "SXINTEGRATOR"
						Dim oSQLNew As String = "IsNull(dbo.sxSaldoEinzel(PR_BuHaMandant, abs({0}), @Zeitraum), 0)"
						Dim oSQLTail As String = " FROM Agentur_PR_Produkte WHERE PR_Owner = @Produkt"

                        Dim oResult As Object
                        Dim oSQL_Query As String = "SELECT 0.0" & vbCrLf
						' Each token separated by spaces or line breaks becomes one term; a
						' leading "-" subtracts it, and abs() removes that sign inside the call.
						' Example: "8000 -8100" yields SELECT 0.0
						' +IsNull(dbo.sxSaldoEinzel(PR_BuHaMandant, abs(8000), @Zeitraum), 0)
						' -IsNull(dbo.sxSaldoEinzel(PR_BuHaMandant, abs(-8100), @Zeitraum), 0)
						' FROM Agentur_PR_Produkte WHERE PR_Owner = @Produkt. A NULL or missing
						' result counts as 0.
						For Each strKonto In oPP.FieldData("P1820").ValueString.Split({vbCr, vbLf, " "}, StringSplitOptions.RemoveEmptyEntries)
							oSQL_Query &= If(strKonto.StartsWith("-"c), "-", "+") & String.Format(oSQLNew, strKonto) & vbCrLf
						Next
                        oSQL_Query &= oSQLTail

                        Try
							oResult = oDataBlock.GetDataEngine.ExecLayer.ExecuteScalarThrowingErrors(oSQL_Query, GetSqlParams(New clCalcTerms(oPP.FieldData("Q3800").ValueString), rdKI, oPP.FieldData("P1999").ValueString))

							dblResult = If(oResult Is DBNull.Value OrElse oResult Is Nothing, 0, mdTypes.MakeDecimal(oResult))
                        Catch ex As Exception
                            mdTools.ShowError(ex, _T("Die Abfrage konnte nicht ausgeführt werden.") & vbCrLf & oSQL_Query)
                        End Try

                    Case "SXVERAENDERUNG"
                        Dim oSQLNew As String = "IsNull(dbo.sxSaldoEinzelVeraenderung(PR_BuHaMandant, abs({0}), @Zeitraum), 0)"
                        Dim oSQLTail As String = " FROM Agentur_PR_Produkte WHERE PR_Owner = @Produkt"

                        Dim oResult As Object
                        Dim oSQL_Query As String = "SELECT 0.0" & vbCrLf
                        ' Same construction and sign handling as SXINTEGRATOR, with
                        ' dbo.sxSaldoEinzelVeraenderung per account token.
                        For Each strKonto In oPP.FieldData("P1820").ValueString.Split({vbCr, vbLf, " "}, StringSplitOptions.RemoveEmptyEntries)
                            oSQL_Query &= If(strKonto.StartsWith("-"c), "-", "+") & String.Format(oSQLNew, strKonto) & vbCrLf
                        Next
                        oSQL_Query &= oSQLTail

                        Try
							oResult = oDataBlock.GetDataEngine.ExecLayer.ExecuteScalarThrowingErrors(oSQL_Query, GetSqlParams(New clCalcTerms(oPP.FieldData("Q3800").ValueString), rdKI, oPP.FieldData("P1999").ValueString))

							dblResult = If(oResult Is DBNull.Value OrElse oResult Is Nothing, 0, mdTypes.MakeDecimal(oResult))
                        Catch ex As Exception
                            mdTools.ShowError(ex, _T("Die Abfrage konnte nicht ausgeführt werden.") & vbCrLf & oSQL_Query)
                        End Try

                    Case "SXBANKKONTO"
                        Dim oSQLNew As String = "IsNull(dbo.sxSaldoKonto(PR_BuHaMandant, abs({0}), @Zeitraum), 0)"
                        Dim oSQLTail As String = " FROM Agentur_PR_Produkte WHERE PR_Owner = @Produkt"

                        Dim oResult As Object
                        Dim oSQL_Query As String = "SELECT 0.0" & vbCrLf
                        ' Same construction and sign handling again, with dbo.sxSaldoKonto per
                        ' account token.
                        For Each strKonto In oPP.FieldData("P1820").ValueString.Split({vbCr, vbLf, " "}, StringSplitOptions.RemoveEmptyEntries)
                            oSQL_Query &= If(strKonto.StartsWith("-"c), "-", "+") & String.Format(oSQLNew, strKonto) & vbCrLf
                        Next
                        oSQL_Query &= oSQLTail

                        Try
							oResult = oDataBlock.GetDataEngine.ExecLayer.ExecuteScalarThrowingErrors(oSQL_Query, GetSqlParams(New clCalcTerms(oPP.FieldData("Q3800").ValueString), rdKI, oPP.FieldData("P1999").ValueString))

							dblResult = If(oResult Is DBNull.Value OrElse oResult Is Nothing, 0, mdTypes.MakeDecimal(oResult))
                        Catch ex As Exception
                            mdTools.ShowError(ex, _T("Die Abfrage konnte nicht ausgeführt werden.") & vbCrLf & oSQL_Query)
                        End Try

                    Case Else
                        Continue For
                End Select
                If dblResult.HasValue Then
                    Dim rdBD As clRowData
                    ' The booking linked in the period (60000/60999) is updated. Without one, a
                    ' new booking is created under the position owner with account P1802, dates
                    ' 60005 and 60800 at the term's last day, the default currency and 60008 from
                    ' settings.
                    If mdTools.IsNotEmpty(oPP.FieldData("60000").ValueString) Then '-> Posten verknüpfen
                        rdBD = oDataBlock.QueryRow(New clRowIdentifier(oPP.FieldData("60000").ValueString, oPP.FieldData("60999").ValueString, xtbl.BD.Table), False)
                    Else
                        rdBD = clRowData.GetRowForAddNew(oDataBlock, xtbl.BD.Table, oPP.Owner)
                        rdBD.SetFieldData("60661", oPP.FieldData("P1802").ValueString)
                        rdBD.SetFieldData("60005", New clCalcTerms(oPP.FieldData("Q3800").ValueString).LastDate)
                        rdBD.SetFieldData("60800", New clCalcTerms(oPP.FieldData("Q3800").ValueString).LastDate)
                        rdBD.SetFieldData("60003", "Meldung " & oPP.FieldData("Q3800").ValueString)
                        rdBD.SetFieldData("60664", Settings.DBProps.BankAccountDefaultCurrency.Value)
                        rdBD.SetFieldData("60008", Settings.DBProps.CounterStartNavType.Value)
                    End If


					' 60004 gets the result times factor 60812, and 60811 gets the raw result;
					' e.g. 1500 with factor -1 stores -1500 and 1500. The row is written through
					' the shared bulk.
					rdBD.SetFieldData("60004", dblResult * mdTypes.MakeDecimal(oPP.FieldData("60812").Value))
                    rdBD.SetFieldData("60811", dblResult)
                    rdBD.SetFieldData("60003", "Meldung " & oDataBlock("Q3800").ValueString)
                    rdBD.SaveBulk(oBulk)
                End If
                ' The abort exception is caught by the Catch below like any other error and
                ' reported there with the position identifier.
                If oProgress.UserTerminated Then Throw New clReportingAbortException
            Catch ex As Exception
                mdTools.ShowError(ex, _TF("Die Verarbeitung wurde abgebrochen bei Datensatz {0}", oPP.Identifier.ToString))
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Fetches the response documents for the transmissions of oSqlReports (their C6000 keys)
    ''' through clElmaCRSManager with the issuer's configured account, and files each one with its
    ''' transmission. A name must be longer than 38 characters: zero-based characters 29 to 37 hold
    ''' the transmission key, and up to three characters from position 38 must begin the default
    ''' owner, otherwise the response is skipped. A closing message reports fetched versus processed
    ''' counts.
    ''' </summary>
    Public Shared Sub FetchAndProcessElma5Responses(DataBlock As clDataBlock, riIssuer As clRowIdentifier, oSqlReports As clSQLQueryNew)
        Dim oElmaManager As New clElmaCRSManager(DataBlock, clKiStAMManager.clElmaAccountConfiguration.GetConfiguration(riIssuer).KiStAvDL_AccountID)
        Dim lstReportItems = oSqlReports.GetRowDataList(DataBlock)
        Dim oIDs As List(Of String) = lstReportItems.Select(Function(oRow As clRowData) oRow.FieldData("C6000").ValueString).ToList()
        Dim oResults As List(Of eAgentur.Meldewesen.clElmaKiStAM.clContentsWithName) = oElmaManager.FetchElma5Responses(riIssuer, oIDs)
        Dim nSuccess As Integer = 0
        For Each oLog In oResults
            If String.IsNullOrEmpty(oLog.FileName) Then Continue For
            If oLog.FileName.Length <= 38 Then
                mdTools.ShowError(_TF("Ein Dateiname stimmt nicht mit dem Schema überein. Die Datei wurde unter dem Pfad {0} abgelegt.", oLog.FilePath))
                Continue For
            End If
            Dim strMeldeID As String = oLog.FileName.Substring(29, 9)
            Dim strOwner As String = xtbl.DU.Table.DefaultOwner
            ' The owner check compares min(3, owner length) characters, ignoring case: a default
            ' owner "AB" compares two, and "ABCD" compares three.
            Dim strOwnerChecker = oLog.FileName.Substring(38, If(strOwner.Length < 3, strOwner.Length, 3))
            If Not strOwner.StartsWithCI(strOwnerChecker) Then
                Continue For
            End If
            Dim oTransfer As New clFileTransmission(DataBlock, New clRowIdentifier(strMeldeID, strOwner, xtbl.DU.Table))

            If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
                ' The target folder is "Inbox\" under the export root plus the last folder name of
                ' the transmission's FilePath; a response whose "Result_" file already exists
                ' there is skipped.
                Dim strDir As String = IO.Path.Combine(mdTools.FixPath(Settings.DBProps.ExportPath.FixedPathValue) & "Inbox\" & IO.Path.GetDirectoryName(mdTools.FixPath(oTransfer.FilePath)).Split("\").Last)
                If Not IO.Directory.Exists(strDir) Then IO.Directory.CreateDirectory(strDir)
                If IO.File.Exists(IO.Path.Combine(strDir, "Result_" & oLog.FileName)) Then Continue For

                Dim strReturn = IO.Path.Combine(strDir, "Result_Complete_" & oTransfer.FileName)
                oTransfer.AddHistoryResult(oLog.Contents, strReturn)
                oTransfer.Save()
                ' VB Rename moves the fetched file from where the manager stored it into that
                ' folder under the "Result_" name.
                Rename(oLog.FilePath, IO.Path.Combine(strDir, "Result_" & oLog.FileName))
            Else
                ' In archive storage the response becomes a new FI record with UTF-8 content,
                ' linked to the transmission and added to its history.
                Dim oFile As New clFile(DataBlock, DataBlock.GetNewRowWithAutocounter(xtbl.FI.Table)) With {
                   .Designation = IO.Path.GetFileNameWithoutExtension(oLog.FileName),
                   .FileType = "xml",
                   .TargetID = oTransfer.Key,
                   .TargetOwner = oTransfer.Owner,
                   .TargetTable = oTransfer.TableID
               }
                oFile.File = clArchiveStorage.WriteAllBytes(clArchiveStorage.DefaultStorage.FormatFinalStorageFileName(oFile.Identifier, , ".xml"), System.Text.Encoding.UTF8.GetBytes(oLog.Contents))

                oFile.Save()
                oTransfer.AddHistoryResult(oLog.Contents, oFile.File)
                oTransfer.Save()
            End If
            nSuccess += 1
        Next
        mdTools.ShowInfo(_T("Abholung der Rückmeldungen"), _TF("Es wurden {0} Rückmeldungen abgeholt. Davon konnten {1} Meldungen erfolgreich verarbeitet werden.", oResults.Count, nSuccess))


    End Sub


    ''' <summary>
    ''' Walks from a transmission (C6), report (Q0) or header (Q3) identifier up to the header and
    ''' returns its company Q362A as a GS identifier. For C6, C66Q3 gives the header, but a filled
    ''' C66Q0 overrides it with the report, which is then resolved through Q06Q3. Returns Nothing
    ''' for invalid identifiers, other tables or a header without company.
    ''' </summary>
    Friend Shared Function GetIssuerId(ByVal oDataBlock As clDataBlock, ByVal riItem As clRowIdentifier) As clRowIdentifier
        If riItem Is Nothing OrElse Not mdTools.IsValidIdentifier(riItem) Then Return Nothing

        Dim rdKopf As clRowData = Nothing
        If riItem.TableID = "C6" Then
            Dim rdModulrow = oDataBlock.QueryRow(riItem, False)
            If Not rdModulrow.FieldData("C66Q3").Empty Then riItem = New clRowIdentifier(rdModulrow.FieldData("C66Q3").ValueStringNullable, xtbl.MK.Table)
            If Not rdModulrow.FieldData("C66Q0").Empty Then riItem = New clRowIdentifier(rdModulrow.FieldData("C66Q0").ValueStringNullable, xtbl.ML.Table)
        End If
        If riItem.TableID = "Q0" Then
            Dim rdMeldungsrow = oDataBlock.QueryRow(riItem, False)
            If Not rdMeldungsrow.FieldData("Q06Q3").Empty Then riItem = New clRowIdentifier(rdMeldungsrow.FieldData("Q06Q3").ValueStringNullable, xtbl.MK.Table)
        End If


        If riItem.TableID = "Q3" Then
            rdKopf = oDataBlock.QueryRow(riItem, False)
        End If

        If rdKopf Is Nothing Then Return Nothing

        If Not rdKopf.FieldData("Q362A").Empty Then Return New clRowIdentifier(rdKopf.FieldData("Q362A").ValueString, xtbl.GS.Table)
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the plan for product and report type (P0621, P06Q2). When none exists, it creates
    ''' one with a new P0000 counter, the table's default owner and the designation "&lt;type&gt;
    ''' &lt;product&gt;". nCount is raised only for a created plan.
    ''' </summary>
    Public Shared Function AddNewPlanRow(Datablock As clDataBlock, strProduct As String, strMeldungsTyp As String, Optional ByRef nCount As Integer = 0) As clRowIdentifier

        Dim sqlPlan As New clSQLQueryNew(xtbl.PL.Table)
        sqlPlan.Where.AddSimplePart("P0621", strProduct, mdPublicEnums.enClause_Operator.Clause_Equals)
        sqlPlan.Where.AddSimplePart("P06Q2", strMeldungsTyp, mdPublicEnums.enClause_Operator.Clause_Equals)
        Dim rdPlan As clRowData = Datablock.GetDataEngine.GetRowDataFromQuery(sqlPlan)
        If rdPlan IsNot Nothing Then
            Return rdPlan.Identifier

        Else
            rdPlan = New clRowData(New clRowIdentifier(Datablock.DataEngine.CounterValue(Datablock, "P0000"), xtbl.PL.Table.DefaultOwner, xtbl.PL.Table.TableID))
            rdPlan.SetFieldData("P0621", strProduct)
            rdPlan.SetFieldData("P06Q2", strMeldungsTyp)

            rdPlan.SetFieldData("P0800", strMeldungsTyp & " " & strProduct)
            rdPlan.Status = clRowData.enRowStatus.enPreparedForAdding
            rdPlan.Save(Datablock)
            nCount += 1
            Return rdPlan.Identifier

        End If

    End Function

    ''' <summary>
    ''' Creates plan positions for every checked template and every checked plan. Existing matches
    ''' are kept unless bOverWrite, which asks for confirmation first (2000, "Abbrechen", returns 0)
    ''' and then deletes the old position with its PN relation. Currency and country come from the
    ''' plan's fund when bUseProductData, otherwise from the selection or defaults. All changes go
    ''' into one bulk saved at the end, so a cancel returns 0 with nothing stored. Returns the count
    ''' created; on an exception, Return Nothing yields 0.
    ''' </summary>
    Public Shared Function CreatePlanPartsFromTemplate(ByVal colItems As clBindingListView(Of clPlanPart), ByVal colDefinitions As clBindingListView(Of clPlan), ByVal DataBlock As clDataBlock, ByVal bOverWrite As Boolean, ByVal bUseProductData As Boolean, Optional ByVal strSelectedCurrency As String = Nothing, Optional ByVal strSelectedCountry As String = Nothing, Optional ByVal oProgress As clProgressCallback = Nothing) As Integer
        Dim nResultcount As Integer
        If bOverWrite Then
            If mdTools.ShowInfo(Nothing, _T("Posten anlegen"), _T("Wollen Sie die vorhandenen Posten wirklich überschreiben?"), Nothing, Nothing, New String() {_T("Ja"), _T("Abbrechen")}) = 2000 Then
                Return 0
            End If
        End If
        Dim dictBookingTypes As New Dictionary(Of String, List(Of Integer))
        Dim dictPlans As New Dictionary(Of clPlan, List(Of clRowData))
        Dim dictCurr As New Dictionary(Of String, String)
        Dim dictCountries As New Dictionary(Of String, String)

        Dim oBulk As New clRowObjectsBulk
        Dim nCount As Integer = 1

        If oProgress Is Nothing Then
            oProgress = New clProgressCallback(1)
        End If

        ' Skipped templates and plans still advance the bar, so it reaches its end either way.
        oProgress.ProgressMax = colItems.Count * colDefinitions.Count
        oProgress.SubMessage = _T("Pflichtposten werden angelegt")
        oProgress.ShowDialog()

        If Not oProgress.Running Then oProgress.Start()
        Try


            For Each oPPSource As clPlanPart In colItems


                oProgress.Message = _TF("Kopiere Posten {0}/{1}", nCount, colItems.Count)
                oProgress.IncrementQuick(1)
                If oPPSource.Checked = False Then
                    oProgress.Increment(colDefinitions.Count)
                    Continue For
                End If

                For Each oPL As clPlan In colDefinitions
                    ' rdPLTarget is never Nothing here, so the currency and country helpers never
                    ' fall back to the template's own values.
                    Dim rdPLTarget As New clRowIdentifier(oPL.MeldungsTyp, xtbl.PL.Table)
                    If oPL.Checked = False Then
                        oProgress.IncrementQuick(1)
                        Continue For
                    End If
                    ' dictCurr, dictCountries and dictPlans cache per product or plan for the
                    ' whole run, so each fund and each plan's positions are read once.
                    Dim strCurr As String = GetPlanPartCurrencyFromLinkedProduct(oPL, oPPSource, DataBlock, rdPLTarget, bUseProductData, dictCurr, strSelectedCurrency)
                    Dim strLand As String = GetPlanPartCountryFromLinkedProduct(oPL, oPPSource, DataBlock, rdPLTarget, bUseProductData, dictCountries, strSelectedCountry)
                    Dim rdOLDPP As clRowData = GetExistingPlanPartForTemplate(oPL, oPPSource, DataBlock, strCurr, strLand, dictPlans)

                    If rdOLDPP IsNot Nothing Then
                        If bOverWrite Then
                            ' Removing the old row from the cache keeps it from matching the next
                            ' template of the same plan.
                            If dictPlans(oPL).Contains(rdOLDPP) Then dictPlans(oPL).Remove(rdOLDPP)

                            Dim sqlPN As New clSQLQueryNew(xtbl.PN.Table)
                            sqlPN.Where.AddSimplePart("P26P1", rdOLDPP.Key)
                            sqlPN.Where.AddSimplePart("P27P1", rdOLDPP.Owner)
                            Dim rdPN As clRowData = sqlPN.GetFirstRowData(DataBlock)
                            If rdPN IsNot Nothing Then
                                rdPN.DeleteBulk(oBulk)
                            End If
                            rdOLDPP.DeleteBulk(oBulk)
                        End If
                    End If

                    If bOverWrite OrElse rdOLDPP Is Nothing Then
                        CreatePlanPartFromTemplate(oPL, oPPSource, oBulk, DataBlock, strCurr, strLand, rdPLTarget, dictBookingTypes)
                        nResultcount += 1
                    End If

                    oProgress.IncrementQuick(1)
                Next
                nCount += 1
                If oProgress.UserTerminated Then

                    mdTools.ShowInfo(_T("Posten kopieren"), _T("Kopiervorgang abgebrochen, es wurden keine neuen Posten angelegt"))

                    Return 0
                End If

            Next

            Using oProgress2 As New clProgressCallback(oBulk.DeDupe.Count)
                oProgress2.MainMessage = _T("Speichere Posten")
                oProgress2.ShowDialog()
                oProgress2.Start()
                oBulk.Save(DataBlock, , oProgress2)

            End Using

            oProgress.Done(True)
            oProgress.Dispose()
            mdTools.ShowInfo(_T("Posten kopieren"), _TF("Die Posten wurden erfolgreich kopiert. Es wurden {0} Posten angelegt.", nResultcount))
            Return nResultcount


        Catch ex As Exception
            mdTools.ShowError(ex)
            oProgress.Done(False)
            oProgress.Dispose()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Finds a stored position of the plan that matches a template. Plans whose P06Q2 starts with
    ''' AWS or AIFMD match by formula P1803, types containing FEIN by account P1802 equal to
    ''' CurrAcct, and all others by type P16P5, country P1608 and currency P1808. The first call per
    ''' plan loads its positions via PN and PL into dictPlans and recurses once; later calls use the
    ''' cache.
    ''' </summary>
    Private Shared Function GetExistingPlanPartForTemplate(ByVal oPlan As clPlan, ByVal oItem As clPlanPart, ByVal DataBlock As clDataBlock, ByVal strCurrency As String, ByVal strCountry As String, ByVal dictPlans As Dictionary(Of clPlan, List(Of clRowData))) As clRowData
        If dictPlans.ContainsKey(oPlan) Then
            For Each rdPP As clRowData In dictPlans(oPlan)
                If oPlan.GetFieldData("P06Q2").ValueString.StartsWithAnyOfCI(REPORTING_TOKEN_AWS, REPORTING_TOKEN_AIFMD) Then
                    If rdPP.FieldData("P1803").ValueString <> oItem.mFormula Then Continue For
                    Return rdPP
                End If
                If oPlan.GetFieldData("P06Q2").ValueString.Contains("FEIN") Then
                    If rdPP.FieldData("P1802").ValueString <> oItem.CurrAcct.ToString Then Continue For
                    Return rdPP
                End If

                If rdPP.FieldData("P16P5").ValueString = oItem.Type AndAlso rdPP.FieldData("P1608").ValueString = strCountry AndAlso rdPP.FieldData("P1808").ValueString = strCurrency Then
                    Return rdPP
                End If

            Next

        Else
            Dim sqlPP As New clSQLQueryNew(xtbl.PP.Table)
            sqlPP.Fields.AddRange(xtbl.PP.Table.Fields)
            sqlPP.From.AddTable(xtbl.PN.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
            sqlPP.From.AddTable(xtbl.PL.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
            sqlPP.Where.AddSimplePart(oPlan.Identifier)

            dictPlans.AddOrSet(oPlan, sqlPP.GetRowDataList(DataBlock))

            Return GetExistingPlanPartForTemplate(oPlan, oItem, DataBlock, strCurrency, strCountry, dictPlans)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Adds one position to the plan from a template. A template without an account (Nothing or 0)
    ''' gets the next one from GetNextAcctType. The row is cloned with a new key and given currency,
    ''' country, a sort value when P1810 is empty, the plan's product as owner and a PN relation,
    ''' both going into the bulk. For types other than AIFMD, FEIN and AWS, a booking type keyed by
    ''' the account is created when the owner lacks it. Without an account, outside AIFMD and AWS,
    ''' only a message is shown.
    ''' </summary>
    Private Shared Sub CreatePlanPartFromTemplate(ByVal oPlan As clPlan, ByVal oItem As clPlanPart, ByVal oBulk As clRowObjectsBulk, ByVal DataBlock As clDataBlock, ByVal strCurrency As String, ByVal strCountry As String, ByVal riMeldungsTyp As clRowIdentifier, ByVal dictBookingTypes As Dictionary(Of String, List(Of Integer)))
        Dim newPP As clRowData

        If oItem.CurrAcct Is Nothing OrElse oItem.CurrAcct = 0 Then
            If riMeldungsTyp IsNot Nothing Then
                oItem.CurrAcct = clPlanPart.GetNextAcctType(DataBlock, Settings.DBProps.CounterStartPlanType.Value, "P1")

            End If
        End If

        If oItem.CurrAcct IsNot Nothing OrElse oPlan.GetFieldData("P06Q2").ValueString.Equals("AIFMD") OrElse oPlan.GetFieldData("P06Q2").ValueString.Contains(REPORTING_TOKEN_AWS) Then
            oItem.FillRowFromProperties()

            newPP = oItem.Row.CloneForAddNew(xtbl.PP.Table.GetCounterValue(DataBlock))
            newPP.SetFieldData("P1808", strCurrency)
            newPP.SetFieldData("P1608", strCountry)

            If mdTools.IsEmpty(newPP.FieldData("P1810").ValueString) Then
                newPP.SetFieldData("P1810", clPlanPart.GetNextSortValue(DataBlock, "P1", oPlan.Key, Nothing, 10000))
            End If
            newPP.Owner = oPlan.Product
            Dim rdPN As clRowData = clPlanPart.CreateRelation(DataBlock, oPlan.Row, newPP, True)
            newPP.SaveBulk(oBulk)
            rdPN.SaveBulk(oBulk)
            If oItem.CurrAcct IsNot Nothing AndAlso
                Not oPlan.GetFieldData("P06Q2").ValueString.Equals("AIFMD") AndAlso
                Not oPlan.GetFieldData("P06Q2").ValueString.Contains("FEIN") AndAlso
                Not oPlan.GetFieldData("P06Q2").ValueString.Contains(REPORTING_TOKEN_AWS) Then
                If PlanPartHasBookingType(oItem, newPP, DataBlock, dictBookingTypes) = False Then
                    CreateNewBookingTypeForPlanPart(oItem, newPP, oPlan, oBulk, DataBlock)
                End If

            End If
        Else
            mdTools.ShowInfo(_T("Kopie der Posten nicht möglich"), _TF("Der Posten {0} - {1} ({2}) kann nicht kopiert werden, da kein Ist-Konto hinterlegt ist.", oItem.Name, oItem.Type, oItem.ID))
            Return
        End If

    End Sub

    ''' <summary>
    ''' Loads the booking type keys (61000) per owner once into dictBookingTypes and tests whether
    ''' P1802 of the new position, read as an integer, is among them.
    ''' </summary>
    Private Shared Function PlanPartHasBookingType(ByVal oItem As clPlanPart, ByVal rdNewPP As clRowData, ByVal DataBlock As clDataBlock, ByVal dictBookingTypes As Dictionary(Of String, List(Of Integer))) As Boolean

        If dictBookingTypes.ContainsKey(rdNewPP.Owner) Then
            Return dictBookingTypes(rdNewPP.Owner).Contains(mdTypes.MakeInt(rdNewPP.FieldData("P1802").ValueString))
        Else
            Dim sqlBT As New clSQLQueryNew(xtbl.BT.Table)
            sqlBT.Fields.Add("61000")
            sqlBT.Where.AddSimplePart("61999", rdNewPP.Owner)

            Dim lstBookingTypes = New List(Of Integer)

            For Each rdBT In sqlBT.GetRowDataList(DataBlock)
                lstBookingTypes.Add(rdBT.FieldData("61000").ValueInteger)
            Next
            dictBookingTypes.AddOrSet(rdNewPP.Owner, lstBookingTypes)
            Return PlanPartHasBookingType(oItem, rdNewPP, DataBlock, dictBookingTypes)
        End If
	End Function

    ''' <summary>
    ''' The new booking type belongs to the position owner, has the template account as key and
    ''' 61010 set to 32, and uses "&lt;plan type&gt; &lt;P16P5&gt; &lt;P1608&gt; &lt;P1838&gt;" as
    ''' designation, with 61724 the plan owner; it is saved through the bulk.
    ''' </summary>
    Private Shared Sub CreateNewBookingTypeForPlanPart(ByVal oItem As clPlanPart, ByVal rdNewPP As clRowData, ByVal oPlan As clPlan, ByVal oBulk As clRowObjectsBulk, DataBlock As clDataBlock)
		Dim newBT = clRowData.GetRowForAddNew(DataBlock, xtbl.BT.Table, rdNewPP.Owner)
		newBT.Key = mdTypes.MakeText(oItem.CurrAcct)
		newBT.SetFieldData("61010", 32)
		newBT.SetFieldData("61001", oPlan.GetFieldData("P06Q2").ValueString & " " & rdNewPP.FieldData("P16P5").ValueString & " " & rdNewPP.FieldData("P1608").ValueString & " " & rdNewPP.FieldData("P1838").ValueString)
		newBT.SetFieldData("61724", oPlan.Owner)
		newBT.SaveBulk(oBulk)
	End Sub


	''' <summary>
	''' With product data, returns the currency of the accounting mandator of the plan's fund (the
	''' plan's parent), falling back to the default bank account currency and cached per product.
	''' Without product data, returns the selected currency or the default. A Nothing riMeldungsTyp
	''' returns the template's own currency.
	''' </summary>
	Private Shared Function GetPlanPartCurrencyFromLinkedProduct(ByVal oPlan As clPlan, ByVal oItem As clPlanPart, ByVal DataBlock As clDataBlock, ByVal riMeldungsTyp As clRowIdentifier, ByVal bUseProductdata As Boolean, Optional dictProductCurrencies As Dictionary(Of String, String) = Nothing, Optional ByVal strSelectedCurrency As String = Nothing) As String
		If riMeldungsTyp IsNot Nothing Then
			If bUseProductdata Then
				' When no dictionary is passed, ?. yields Nothing, which If treats as false, so
				' the fund is read on every call.
				If dictProductCurrencies?.ContainsKey(oPlan.Product) Then
					Return dictProductCurrencies(oPlan.Product)
				Else
					Dim strCurr As String = mdTools.Coalesce(New clFonds(DataBlock, oPlan.GetParent()).AccountingMandator.Currency, Settings.DBProps.BankAccountDefaultCurrency.Value)
					dictProductCurrencies?.AddOrSet(oPlan.Product, strCurr)
					Return strCurr
				End If
			Else
				Return mdTools.Coalesce(strSelectedCurrency, Settings.DBProps.BankAccountDefaultCurrency.Value)
			End If
		Else
			Return oItem.Currency
		End If
	End Function

	''' <summary>
	''' Same scheme as the currency helper, using the fund's address country; without product data,
	''' the selected country or "DE".
	''' </summary>
	Private Shared Function GetPlanPartCountryFromLinkedProduct(ByVal oPlan As clPlan, ByVal oItem As clPlanPart, ByVal DataBlock As clDataBlock, ByVal riMeldungsTyp As clRowIdentifier, ByVal bUseProductdata As Boolean, Optional dictProductCountries As Dictionary(Of String, String) = Nothing, Optional ByVal strSelectedCountry As String = Nothing) As String
		If riMeldungsTyp IsNot Nothing Then
			If bUseProductdata Then
				If dictProductCountries?.ContainsKey(oPlan.Product) Then
					Return dictProductCountries(oPlan.Product)
				Else
					Dim strCountry As String = New clFonds(DataBlock, oPlan.GetParent()).Address.Land
					dictProductCountries?.AddOrSet(oPlan.Product, strCountry)
					Return strCountry
				End If
			Else
				Return mdTools.Coalesce(strSelectedCountry, "DE")
			End If
		Else
			Return oItem.Country
		End If
	End Function


	''' <summary>
	''' Stores one AIFMD transmission. FillFIData places and writes the XML under strFileName, the
	''' archive question is asked once per run, the transmission is saved into the bulk, and the XML
	''' is compressed with its report printed or linked. Returns Nothing when there is no
	''' transmission, when errors stop the write, or when DocumentData is empty. Otherwise it
	''' returns the transmission path and the report file to reuse for the next part. The method
	''' contains no Await, so the task is complete when it returns.
	''' </summary>
	Private Shared Async Function WriteAIFMDDocumentAsync(Datablock As clDataBlock, oTransmissionFile As clFileTransmission, strFileName As String, colErrors As Dictionary(Of String, String), strZipExtension As String, ByVal oBulkSave As clRowObjectsBulk, Optional oKopf As clRowData = Nothing, Optional oReportFile As clFile = Nothing, Optional ByVal oProgress As clProgressCallback = Nothing) As System.Threading.Tasks.Task(Of Tuple(Of String, clFile))
		Dim strPath As String
		If oTransmissionFile Is Nothing Then Return Nothing
		strPath = Nothing
		oTransmissionFile.FileName = strFileName
		oTransmissionFile.FileType = "xml"
		' With an Errortext, the file is written only when the debug flag
		' ADD_OPTION_CREATE_REPORT_WITH_ERRORS is on and the user picks "Trotzdem erzeugen"
		' (2000), passing the existing FilePath as error path. Without the flag, a transmission
		' that already has a FilePath returns Nothing; one without a path continues.
		If mdTools.IsEmpty(oTransmissionFile.Errortext) Then
			clReporting.FillFIData(Datablock, oTransmissionFile, mdTools.MakeExportPath(strFileName))
		Else
			'Export trotzdem zulassen
			If mdTools.IsDebugFlagTrue("ADD_OPTION_CREATE_REPORT_WITH_ERRORS", False) Then
				If mdTools.ShowInfo(mdForm.GetRunningMainForm(), _T("Die Dateierzeugung ist fehlgeschlagen"), _T("Technische Fehlermeldung:"), String.Join(vbCrLf & vbCrLf, colErrors.Values.ToArray), Nothing, {"Abbrechen", "Trotzdem erzeugen"}) = 2000 Then
					strPath = oTransmissionFile.FilePath
					clReporting.FillFIData(Datablock, oTransmissionFile, mdTools.MakeExportPath(strFileName), strPath)
				Else
					Return Nothing
				End If
			ElseIf mdTools.IsNotEmpty(oTransmissionFile.FilePath) Then
				Return Nothing
			End If
		End If
		If oReportFile Is Nothing Then
			' Asked only while no report file is known. 1000 leaves it Nothing, so a report is
			' printed below. 2000 sets a new clFile, so no report is printed and a link is made
			' only if it has a File. Any other answer closes the optional progress and aborts the
			' whole run.
			Select Case mdTools.ShowInfo(mdForm.GetRunningMainForm(), _T("Berichtsarchivierung"), _T("Soll ein Bericht für die Meldung archiviert und hinterlegt werden? Der Vorgang dauert eventuell länger."), Nothing, Nothing, New String() {_T("Report archivieren"), _T("Weiter ohne Report"), _T("Abbrechen")})
				Case 1000
				Case 2000
					oReportFile = New clFile
				Case Else
					If oProgress IsNot Nothing Then
						oProgress.Done(True)
						oProgress.Dispose()
					End If
					Throw New clReportingAbortException
			End Select
		End If
		oTransmissionFile.SaveBulk(oBulkSave)


		If mdTools.IsNotEmpty(oTransmissionFile.DocumentData) Then
			If clArchiveStorage.DefaultStorage.IsRealFilesystem Then

				' DocumentData is written as UTF-8 to strFileName, while compression reads
				' FilePath. For zip, ".xml" is replaced (A.xml becomes A.zip); for gzip, the
				' extension is appended (A.xml becomes A.xml.gz).
				Global.mimevel.common.mdCommonTools.WriteBinaryFile(strFileName, System.Text.Encoding.UTF8.GetBytes(oTransmissionFile.DocumentData))

				If strZipExtension = ".zip" Then
					mdZipUnZip.SimpleZip(oTransmissionFile.FilePath.Replace(".xml", strZipExtension), oTransmissionFile.FilePath)
				Else
					mdZipUnZip.SimpleGZip(oTransmissionFile.FilePath & strZipExtension, oTransmissionFile.FilePath)
				End If


				' A printed report hangs on an event of type "Bericht" attached to the
				' transmission. An existing report file is linked through a new ER row: 7L67K is
				' taken from the file's 7Q67K, and 7L800 to 7L802 name the transmission; the row
				' is stored in the bulk.
				If oReportFile Is Nothing Then
					Dim oVBA As New clVBA(Datablock, "clReporting.WriteAIFMDDocumentAsync")

					oReportFile = clReportingAIFMD.PrintAIFMDReport(Datablock, oVBA, oKopf, oProgress)
					Dim evtAIFMD As clEventReference = clEventReference.CreateNewEventReferenceWithEvent(Datablock, oTransmissionFile.Identifier)
					With evtAIFMD.Event
						.Event = "Bericht"
						.Subject = strFileName
						.DateBegin = Date.Now
						.AddFile(oReportFile)
					End With
					evtAIFMD.SaveAll()

				ElseIf mdTools.IsNotEmpty(oReportFile.File) Then
					Dim rdER As clRowData = clRowData.GetRowForAddNew(Datablock, xtbl.ER.Table)
					rdER.SetFieldData("7L67K", oReportFile.GetFieldData("7Q67K").ValueString)
					rdER.SetFieldData("7L801", oTransmissionFile.Key)
					rdER.SetFieldData("7L802", oTransmissionFile.Owner)
					rdER.SetFieldData("7L800", oTransmissionFile.TableID)
					rdER.SaveBulk(oBulkSave)
				End If
			Else
				' In archive storage a new FI record holds the zip or gzip of the stored XML, with
				' DMS type Reporting_AIFMD_Compressed, and points at the transmission; this branch
				' prints and links no report.
				Dim oFile As New clFile(Datablock, New clRowIdentifier(xtbl.FI.Table.GetCounterValue(Datablock), xtbl.FI.Table))
				oFile.File = mdTools.MakeArchivePath(clArchiveStorage.FormatFinalStorageFileName(oFile.Identifier, "", strZipExtension))
				oFile.Designation = oTransmissionFile.FileDesignation
				oFile.FileType = strZipExtension.Replace(".", "")
				oFile.DMSType = "Reporting_AIFMD_Compressed"
				oFile.Target = oTransmissionFile.Identifier
				If strZipExtension = ".zip" Then
					Dim oEntries As New List(Of mdZipUnZip.clZipFileEntry)
					Dim oEntry As New mdZipUnZip.clZipFilePathEntry
					oEntry.Filename = oTransmissionFile.File.File
					oEntry.FileAlias = oTransmissionFile.FileName
					oEntries.Add(oEntry)

					clArchiveStorage.WriteAllBytes(
					oFile.File, mdZipUnZip.StreamZip(Nothing, oEntries).ToArray())
				Else
					mdZipUnZip.SimpleGZip(oFile, oTransmissionFile.File)
				End If
				oFile.Save(Datablock)
			End If
			' The header keeps the last transmission path in Q3804, which CopyMeldungsKopf clears
			' when copying.
			oKopf.SetFieldData("Q3804", oTransmissionFile.FilePath)


			Return New Tuple(Of String, clFile)(oTransmissionFile.FilePath, oReportFile)
		Else
			Return Nothing
		End If
	End Function

End Class

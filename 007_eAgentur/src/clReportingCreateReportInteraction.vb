' Builds a reporting file for a header row, hands the work to a clReporting generator and writes
' the outcome back to that header. When the task targets a C6 row, either directly or through
' riDU, WorkAsync first loads a clFileTransmission and points RowIdentifer at the ML row it
' belongs to. For revoke, delete and correct submission types it then checks that transmission,
' asks the user to confirm and saves it. It then loads the header (kopf), its GS rows and the
' detail rows, and dispatches on the header's report value to a generator that returns the file
' path. On success it stores the archive path and a Q3803 value in the header, reports whether the
' latest DU row carries an error text, and saves. Progress is advanced in steps that add up to
' ProgressMax, and every early exit returns False.
Imports System.IO
Imports System.Xml
Imports eAgentur.Fachverfahren
Imports eAgentur.Meldewesen
Imports eAgentur.Meldewesen.mdReporting

<TableID("Q0")>
Public Class clReportingCreateReportInteraction
    Inherits clInteractionTask

    ''' <summary>
    ''' Defaults to enNothing, which matches none of the cases in WorkAsync's C6 branch, so no check
    ''' or confirmation is made; the value is also passed on to the CRS and FATCA generators.
    ''' </summary>
    Public Property enSubmissionTypeValue As Meldewesen.mdReporting.enSubmissionType = Meldewesen.mdReporting.enSubmissionType.enNothing
    ''' <summary>
    ''' Optional second row; when its TableID is C6 it, rather than RowIdentifer, is the source of
    ''' the file transmission.
    ''' </summary>
    Private Property riDU As clRowIdentifier
    ''' <summary>
    ''' When this is "Q3", the header is read from table Q3 using RowIdentifer's key and owner, and
    ''' the detail query is not narrowed to RowIdentifer.
    ''' </summary>
    Public Property rowType As String
    Public Sub New(oProgress As clProgressCallback, oRI As clRowIdentifier)
        MyBase.New(oProgress, oRI)
    End Sub
    ''' <summary>
    ''' nSubType is converted implicitly to the enum; unlike the enum overload, riDU is always
    ''' created here, against the DU table, even when strDUID is Nothing.
    ''' </summary>
    Public Sub New(oProgress As clProgressCallback, oRI As clRowIdentifier, nSubType As Long, Optional strDUID As String = Nothing)
        MyBase.New(oProgress, oRI)
        enSubmissionTypeValue = nSubType
        riDU = New clRowIdentifier(strDUID, xtbl.DU.Table)
    End Sub

    ''' <summary>
    ''' riDU may stay Nothing, in which case only RowIdentifer's TableID decides whether the
    ''' transmission branch runs.
    ''' </summary>
    Public Sub New(oProgress As clProgressCallback, oRI As clRowIdentifier, enSubType As mdReporting.enSubmissionType, Optional riDU As clRowIdentifier = Nothing)
        MyBase.New(oProgress, oRI)
        enSubmissionTypeValue = enSubType
        Me.riDU = riDU
    End Sub
    ''' <summary>
    ''' Sets only rowType, so the submission type stays enNothing.
    ''' </summary>
    Public Sub New(oProgress As clProgressCallback, oRI As clRowIdentifier, strRowType As String)
        MyBase.New(oProgress, oRI)
        rowType = strRowType
    End Sub

    ''' <summary>
    ''' Matches the increments made on the successful path of WorkAsync: 1 + 1 + 1 + 2 + 1 = 6.
    ''' </summary>
    Protected Overrides Function ProgressMax() As Integer
        Return 6
    End Function

    ''' <summary>
    ''' For each part, reads product and message type from AIFM_PL_Planungen by the part's Q06P0 and
    ''' Q0999 values and pairs the Q0000 value with a display text; e.g. Q0000 "4711", product "A",
    ''' type "B" gives ("4711", "4711 | A | B").
    ''' </summary>
    Private Function GetReportList(arrParts As clRowData()) As List(Of KeyValuePair(Of String, String))
        Dim aList As New List(Of KeyValuePair(Of String, String))
        For Each part In arrParts

            Dim objEng As clDataEngine = DataBlock.GetDataEngine
            'holen der daten
            Dim strProduct As String = objEng.GetStrFromQuery("SELECT IsNull((AIFM_PL_Planungen.PL_Produkt), '') FROM AIFM_PL_Planungen WITH (NOLOCK)  WHERE PL_ID = '" & part.FieldData("Q06P0", Nothing).Text.Replace("'", "''") & "' AND PL_Owner = '" & part.FieldData("Q0999", Nothing).Text.Replace("'", "''") & "'", False, Nothing)
            Dim strTypeId As String = objEng.GetStrFromQuery("SELECT IsNull((AIFM_PL_Planungen.PL_MeldungsTyp), '') FROM AIFM_PL_Planungen WITH (NOLOCK)  WHERE PL_ID = '" & part.FieldData("Q06P0", Nothing).Text.Replace("'", "''") & "' AND PL_Owner = '" & part.FieldData("Q0999", Nothing).Text.Replace("'", "''") & "'", False, Nothing)
            'add lines to report
            aList.Add(New KeyValuePair(Of String, String)(part.FieldData("Q0000", Nothing).Text, part.FieldData("Q0000", Nothing).Text & " | " & strProduct & " | " & strTypeId))
        Next
        Return aList
    End Function




    ''' <summary>
    ''' Returns True only at the end of the Try block; guard failures, user cancellations, empty
    ''' generator results and exceptions all return False.
    ''' </summary>
    Protected Overrides Async Function WorkAsync() As Task(Of Boolean)
        Dim ftTrans As clFileTransmission = Nothing
        Dim intCounter As Integer
        Dim intID As Integer
        ' The transmission branch runs when RowIdentifer or a given riDU belongs to table C6.
        If Me.RowIdentifer.TableID = "C6" OrElse (Me.riDU IsNot Nothing AndAlso Me.riDU.TableID = "C6") Then
            ' When riDU is set it is used even if only RowIdentifer is the C6 row.
            ftTrans = New clFileTransmission(Me.DataBlock, mdToolsPrivate.IIf(Me.riDU Is Nothing, Me.RowIdentifer, Me.riDU))
            ' From here on, RowIdentifer names the ML row of the transmission, so the header
            ' lookup and the detail filter below start from that row instead of the C6 row.
            Me.RowIdentifer = New clRowIdentifier(ftTrans.MeldungsID, ftTrans.Owner, xtbl.ML.Table)
            ' Submission types outside these three pairs pass on with no check, no dialog and no
            ' save.
            Select Case Me.enSubmissionTypeValue
                Case Meldewesen.mdReporting.enSubmissionType.enStornoReport, Meldewesen.mdReporting.enSubmissionType.enTestStornoReport
                    ' These guard failures return False without setting SuccessTitle or
                    ' terminating progress, unlike a refusal in the dialog.
                    If Not ftTrans.CanRevoke Then
                        Return False
                    End If
                    If Not mdTools.FileExist(ftTrans.FilePath) Then
                        Return False
                    End If
                    Dim ft = New clUserInteraction.clPart("cancelation") With {
                        .Title = _T("Stornomeldung"),
                        .Message = _TF("Soll für diese Meldung eine Stornomeldung erstellt werden?"),
                        .PartType = clUserInteraction.clPart.enInteractionPartType.YesNoQuestion
                    }
                    Await Me.Progress.ShowUserActionAsync(New clUserInteraction With {
                                                                  .Parts = {ft},
                                                                  .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
                    ' A result of 0 is treated as the user answering No.
                    If ft.BooleanResult = 0 Then
                        Me.SuccessTitle = _T("Erstellung der Stornomeldung abgebrochen")
                        Me.Progress.Terminate()
                        Return False
                    End If
                    ' Only the revoke path stamps the transmission as invalidated with the current
                    ' time and user before saving; the delete and correct paths save without
                    ' changing these fields.
                    ftTrans.Invalidated = Now
                    ftTrans.InvalidatedBy = User.UserID
                    ftTrans.Save()
                Case Meldewesen.mdReporting.enSubmissionType.enDeleteReport, Meldewesen.mdReporting.enSubmissionType.enTestDeleteReport
                    If Not ftTrans.CanDelete Then
                        Return False
                    End If
                    If Not mdTools.FileExist(ftTrans.FilePath) Then
                        Return False
                    End If
                    Dim ft = New clUserInteraction.clPart("deletion") With {
                        .Title = _T("Löschmeldung"),
                        .Message = _T("Soll für diese Meldung eine Löschmeldung erstellt werden?") & vbNewLine & _T("Achtung! Die Löschmeldung wird für alle in der Meldung enthaltenen Konten erstellt."),
                        .PartType = clUserInteraction.clPart.enInteractionPartType.YesNoQuestion
                    }
                    Await Me.Progress.ShowUserActionAsync(New clUserInteraction With {
                                           .Parts = {ft},
                                           .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
                    If ft.BooleanResult = 0 Then
                        Me.SuccessTitle = _T("Erstellung der Löschmeldung abgebrochen")
                        Me.Progress.Terminate()
                        Return False
                    End If
                    ftTrans.Save()
                Case Meldewesen.mdReporting.enSubmissionType.enPatchReport, Meldewesen.mdReporting.enSubmissionType.enTestPatchReport
                    If Not ftTrans.CanCorrect Then
                        Return False
                    End If
                    If Not mdTools.FileExist(ftTrans.FilePath) Then
                        Return False
                    End If
                    Dim ft = New clUserInteraction.clPart("correction") With {
                        .Title = _T("Korrekturmeldung"),
                        .Message = _TF("Soll für diese Meldung eine Korrekturmeldung erstellt werden?"),
                        .PartType = clUserInteraction.clPart.enInteractionPartType.YesNoQuestion
                    }
                    Await Me.Progress.ShowUserActionAsync(New clUserInteraction With {
                                           .Parts = {ft},
                                           .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
                    If ft.BooleanResult = 0 Then
                        Me.SuccessTitle = _T("Erstellung der Korrekturmeldung abgebrochen")
                        Me.Progress.Terminate()
                        Return False
                    End If
                    ftTrans.Save()
            End Select
        End If
        Me.Progress.Increment(1)

        'Select the data for data create record
        Dim kopf As clRowData = If(Me.rowType = "Q3", New clRowData(New clRowIdentifier(Me.RowIdentifer.Key, Me.RowIdentifer.Owner, "Q3")).GetRow(Me.DataBlock, False), clReporting.GetKopf(Me.DataBlock, Me.RowIdentifer))
        ' All three rows come from the GS table with the header's Q3999 owner; GV and GVL are
        ' looked up only when their key fields are filled and otherwise reach the generators as
        ' Nothing.
        Dim rowGS As clRowData = Me.DataBlock.QueryRow(New clRowIdentifier(kopf.FieldData("Q362A", Nothing).ValueString, kopf.FieldData("Q3999", Nothing).ValueString, xtbl.GS.Table))
        Dim rowGV As clRowData = Nothing
        If mdTools.IsNotEmpty(kopf.FieldData("Q332A", Nothing).ValueString) Then
            rowGV = Me.DataBlock.QueryRow(New clRowIdentifier(kopf.FieldData("Q332A", Nothing).ValueString, kopf.FieldData("Q3999", Nothing).ValueString, xtbl.GS.Table))
        End If
        Dim rowGVL As clRowData = Nothing
        If mdTools.IsNotEmpty(kopf.FieldData("Q3837", Nothing).ValueString) Then
            rowGVL = Me.DataBlock.QueryRow(New clRowIdentifier(kopf.FieldData("Q3837", Nothing).ValueString, kopf.FieldData("Q3999", Nothing).ValueString, xtbl.GS.Table))
        End If
        ' This value selects the generator in the Select Case below.
        Dim strReport As String = kopf.FieldData("Q3815", Nothing).ValueString

        'Select the data for data detail record
        Dim arrPart As clRowData()
        ' Detail rows are ML rows whose Q06Q3 and Q0999 match the header's key and owner; outside
        ' the Q3 mode they are also narrowed to RowIdentifer, so a run started from a transmission
        ' keeps just that ML row.
        Dim qPart As New clSQLQueryNew(enSqlFlags.None)
        qPart.Fields.AddRange(xtbl.ML.Table.Fields)
        qPart.Where.AddSimplePart("Q06Q3", kopf.Key)
        qPart.Where.AddSimplePart("Q0999", kopf.Owner)
        If Not Me.rowType = "Q3" Then
            qPart.Where.AddSimplePart(Me.RowIdentifer)
        End If
        arrPart = qPart.GetRowDataList(Me.DataBlock).ToArray

        ' Any report whose Q3815 contains "esma" in any letter case may continue with no detail
        ' rows; all others end here as cancelled.
        If Not kopf.FieldData("Q3815", Nothing).ValueString.ToLower.Contains("esma") And arrPart.Length = 0 Then
            Me.SuccessTitle = _T("Keine Meldungen vorhanden")
            Me.Progress.Terminate()
            Return False
        End If
        Me.Progress.Increment(1)

        ' This part is not shown to the user in this method; its Result is passed, through
        ' MakeInt, to the ESMA generator.
        Dim part As New clUserInteraction.clPart

        ' When there is no transmission, the queried rows are replaced by what
        ' GetMultiValueBoxForReports returns for the header; in transmission runs the filtered
        ' query result is kept.
        If ftTrans Is Nothing Then
            arrPart = clReporting.GetMultiValueBoxForReports(Me.DataBlock, kopf)
        End If

        Me.Progress.Increment(1)

        Dim strFile As String
        'Wenn wir nur in eine Datei schreiben, wird das Verzeichnis festgelegt

        Try
            ' On a real filesystem the base path is the archive path plus "Meldungen\" and
            ' CheckPath is called on it; otherwise strFile starts as Nothing and the generators
            ' build from that.
            strFile = Nothing
            If clArchiveStorage.DefaultStorage.IsRealFilesystem Then

                strFile = Settings.DBProps.ArchivePath.FixedPathValue & "Meldungen\"
                mdTools.CheckPath(strFile)

            End If

            Select Case strReport
                Case "ESMA", "ESMA_DE", "ESMA_GB", "ESMA_LI", "ESMA_LU"
                    ' Reads field 73802 from the LL table where 73801 equals the report value and
                    ' 73679 is "MeldungsEmpfaenger".
                    Dim myQuery As New clSQLQueryNew(xtbl.LL.Table)
                    myQuery.Fields.Add("73802")
                    myQuery.Where.AddSimplePart("73801", strReport)
                    myQuery.Where.AddSimplePart("73679", "MeldungsEmpfaenger")
                    Dim strDescription As String = DataBlock.DataEngine.GetStrFromQuery(myQuery.GetSQL)

                    ' "BaFin" is kept unless the description contains "/", in which case the text
                    ' before the first "/" is used; e.g. "XY/Z" gives the folder "XY_" plus the
                    ' header's Q3800 value and a separator.
                    Dim strBZSTProduct As String = "BaFin"
                    If strDescription.Contains("/") Then
                        strBZSTProduct = strDescription.Substring(0, strDescription.IndexOf("/"c))
                    End If

                    strFile = strFile & strBZSTProduct & "_" & kopf.FieldData("Q3800", Nothing).ValueString & IO.Path.DirectorySeparatorChar
                    mdTools.CheckPath(strFile)

                    ' Each detail row's GetRow result is collected in the same order as arrPart.
                    Dim lstRI As New List(Of clRowIdentifier)
                    For Each row As clRowData In arrPart
                        Dim rowDetail As clRowIdentifier = row.GetRow(Me.DataBlock)
                        lstRI.Add(rowDetail)
                    Next
                    ' The generator's return value replaces strFile; an empty result is treated
                    ' below as a cancelled run.
                    strFile = clReporting.ReportingAIFMD(Me.DataBlock, kopf, rowGS, rowGV, arrPart, strFile, mdTypes.MakeInt(part.Result), lstRI, Me.Progress)


                Case "BBk_InvV"
                    clReporting.AppendGenericFilename(strFile, "BBk_InvV", kopf, True)
                    strFile = clReporting.ReportingBbk_Invv(Me.DataBlock, kopf, rowGS, rowGV, arrPart, strFile, Me.Progress, rowGVL)

                ' Unlike its neighbours, BBk_AWS makes no AppendGenericFilename call before its
                ' generator.
                Case "BBk_AWS"
                    strFile = clReporting.ReportingBBk_AWS(Me.DataBlock, kopf, rowGS, rowGV, arrPart, strFile, Me.Progress)

                Case "BBk_AWZEL"
                    clReporting.AppendGenericFilename(strFile, "BBk_AWZEL", kopf, True)
                    strFile = clReporting.ReportingBbk_AWZEL(Me.DataBlock, kopf, rowGS, rowGV, arrPart, strFile, Me.Progress)

                Case "BBk_AUSWI"
                    clReporting.AppendGenericFilename(strFile, "BBk_AUSWI", kopf, True)
                    strFile = clReporting.ReportingBbk_AUSWI(Me.DataBlock, kopf, rowGS, rowGV, arrPart, strFile, Me.Progress)

                ' Only the CRS and FATCA generators receive the transmission and the submission
                ' type.
                Case "CRS_DE", "CRS_LU"
                    clReporting.AppendGenericFilename(strFile, "CRS", kopf, False)
                    strFile = clReporting.ReportingCrs(Me.DataBlock, kopf, rowGS, rowGV, arrPart, strFile, ftTrans, Me.enSubmissionTypeValue, Me.Progress)
                Case "FATCA_DE", "FATCA_LU"
                    clReporting.AppendGenericFilename(strFile, "BZSt_FATCA", kopf, False)
                    strFile = clReporting.ReportingFATCA(Me.DataBlock, kopf, rowGS, rowGV, arrPart, strFile, ftTrans, Me.enSubmissionTypeValue)
                ' FSAK and DAC6 call no generator, and any report value not listed here also
                ' leaves strFile as the preceding steps set it.
                Case "BZSt_FSAK"
                    clReporting.AppendGenericFilename(strFile, "BZSt_FSAK", kopf, False)
                Case "BZSt_DAC6"
                    clReporting.AppendGenericFilename(strFile, "BZSt_DAC6", kopf, False)
            End Select

            Me.Progress.Increment(2)

            ' The header is saved once here, before path conversion; an empty strFile ends the run
            ' as cancelled.
            If mdTools.IsNotEmpty(strFile) Then
                kopf.Save(Me.DataBlock)
            Else
                Me.SuccessTitle = _T("Dateierzeugung abgebrochen")
                Me.Progress.Terminate()
                Return False
            End If

            ' The archive path is checked again, because the header fields below are only written
            ' when it is not empty.
            strFile = mdTools.MakeArchivePath(strFile)
            Me.Progress.Increment(1)

            If mdTools.IsNotEmpty(strFile) Then
                ' Q3804 holds the archive path of the created file.
                kopf.SetFieldData("Q3804", strFile, False)
                ' Picks one DU row joined to the header's ML rows, the first by C6903 ordering, to
                ' learn whether the last transmission carries an error text.
                Dim mySQLQueryDU As New clSQLQueryNew(enSqlFlags.None)
                mySQLQueryDU.From.Table = xtbl.DU.Table
                mySQLQueryDU.Fields.AddRange(xtbl.DU.Table.Fields)
                mySQLQueryDU.From.AddTable(xtbl.ML.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                mySQLQueryDU.Where.AddSimplePart("Q06Q3", kopf.Key)
                mySQLQueryDU.Where.AddSimplePart("Q0999", kopf.Owner)
                mySQLQueryDU.Sort.Add("C6903", False)
                mySQLQueryDU.MaxRecords = 1
                Dim objRowDU As clRowData = mySQLQueryDU.GetFirstRowData(Me.DataBlock)
                Dim objDU As clFileTransmission = Nothing
                If objRowDU IsNot Nothing Then
                    objDU = New clFileTransmission(Me.DataBlock, objRowDU)
                End If
                ' With no DU row, or one with an empty Errortext, the success message is shown
                ' instead of the warning.
                If objDU IsNot Nothing AndAlso Not String.IsNullOrEmpty(objDU.Errortext) Then
                    Dim ftUI = New clUserInteraction.clPart("filewitherrors") With {
                    .Title = _T("Dateierzeugung"),
                    .Message = _T("Die Datei/en wurde/n mit Fehler/n erzeugt."),
                    .PartType = clUserInteraction.clPart.enInteractionPartType.TextOnly
                    }
                    Await Me.Progress.ShowUserActionAsync(New clUserInteraction With {
                                            .Parts = {ftUI},
                                            .Style = New clUserInteraction.clStyle With {.Icon = "warning"}})
                Else
                    Dim ftUI = New clUserInteraction.clPart("filecreated") With {
                    .Title = _T("Dateierzeugung"),
                    .Message = _T("Die Datei/en wurde/n erfolgreich erzeugt."),
                    .PartType = clUserInteraction.clPart.enInteractionPartType.TextOnly
                    }
                    Await Me.Progress.ShowUserActionAsync(New clUserInteraction With {
                                           .Parts = {ftUI},
                                           .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
                End If
                ' The counter is the three digits before "_korrektur.xml" (3 + 14 characters = 17)
                ' or before ".xml" (3 + 4 = 7), plus one; e.g. "..._005.xml" gives "005" and so 6;
                ' off a real filesystem, plain files use the stored Q3803 value plus one.
                If strReport = "BBk_InvV" Then
                    If strFile.EndsWith("_korrektur.xml") Then
                        intCounter = mdToolsPrivate.IIf(strFile.Length > 17, mdTypes.MakeInt(strFile.Substring(strFile.Length - 17, 3)) + 1, intCounter)
                    Else
                        If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
                            intCounter = mdToolsPrivate.IIf(strFile.Length > 7, mdTypes.MakeInt(strFile.Substring(strFile.Length - 7, 3)) + 1, intCounter)
                        Else
                            intCounter = kopf.FieldData("Q3803", Nothing).ValueInteger + 1
                        End If
                    End If
                    kopf.SetFieldData("Q3803", intCounter, False)
                    ' Switches the active data pane of the running main form to its first tab.
                    mdForm.GetRunningMainForm().DataExplorer.ActiveTab.ActiveDataPane.ShowTab(0)
                End If
                ' On a real filesystem the value after the last backslash becomes the ID, e.g.
                ' "...\123" gives 123; otherwise intID keeps 0 and 0 is stored.
                If strReport = "BBk_AWS" Then
                    If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
                        intID = mdTypes.MakeInt(strFile.Substring(strFile.LastIndexOf("\"c) + 1))
                    End If
                    kopf.SetFieldData("Q3803", intID, False)
                End If
                ' Q3803 is raised by one only when archive storage is not a real filesystem.
                If strReport = "BBk_AWZEL" OrElse strReport = "BBk_AUSWI" Then
                    If Not clArchiveStorage.DefaultStorage.IsRealFilesystem Then
                        kopf.SetFieldData("Q3803", kopf.FieldData("Q3803", Nothing).ValueInteger + 1, False)
                    End If
                    mdForm.GetRunningMainForm().DataExplorer.ActiveTab.ActiveDataPane.ShowTab(0)
                End If
                ' The second save stores Q3804 and any Q3803 change made above.
                kopf.Save(Me.DataBlock)
            End If

            ' Also reached when MakeArchivePath returned an empty path; the header then keeps its
            ' old path and the run still reports success.
            Me.SuccessTitle = _T("Die Datei/en wurde/n erfolgreich erzeugt.")
            Return True
        Catch Ex As clReportingAbortException
            Return False
        Catch ex As Exception
            Me.Progress.AddError(_TF("Die Dateierzeugung ist fehlgeschlagen. Fehler: {0}", ex.Message))
            Return False
        End Try
    End Function
End Class

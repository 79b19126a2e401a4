' Provides the investment fund statistics (InvV) reporting frame. Its menu handlers check which
' tab is active and then trigger named actions on the custom form shown there: downloading
' messages and fetching exchange rates. Another handler opens an asset dialog. Updating reports
' creates any missing report rows (ML) for the current header, in two passes over the plan rows of
' types InvV_10390 and InvV_10391.
Imports eAgentur.xtbl

Public Class frmFrameMeldungBbkInvV
    Inherits frmFrameMeldungen

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Same construction order as the other reporting frames: base constructor with this frame's
    ''' names, title, then Init after Initialized is set.
    ''' </summary>
    Public Sub New(ByVal DataBlock As clDataBlock)
        MyBase.New(DataBlock, "Main_MeldungenBbkInvV", "BBk_InvV", "InvV")
        Me.SetTitle(_T("Statistik über Investmentvermögen (InvV)", Nothing))

        CloseOnEscape = False

        Me.Initialized = True

        Init(Nothing)
    End Sub
    Public Shared Function GetInstance(Optional ByVal DataBlock As clDataBlock = Nothing) As frmFrameMeldungBbkInvV
        Return DirectCast(GetSingletonFormInstance(GetType(frmFrameMeldungBbkInvV), New Object() {DataBlock}, False), frmFrameMeldungBbkInvV)
    End Function

#End Region

    Public Overrides Function GetLicenseKey() As mdLicense.enLicenseTask
        Return mdLicense.enLicenseTask.StartDalmeRiaReportingBBk
    End Function

    <Obsolete("mnuReportingConfigAccessDataAPI verwenden")>
    Public Sub mnuZugangsdatenBbk(ByVal sender As System.Object)
        ' Obsolete entry point that forwards to the new handler only when the rights check passes.
        If mdGlobals.RightsManager.CheckRight("mnuReportingConfigAccessDataAPI", "") Then
            mnuReportingConfigAccessDataAPI(sender)
        End If
    End Sub
    Public Overrides Sub mnuReportingConfigAccessDataAPI(ByVal sender As System.Object)

        'ZB/InvV
        Dim frmDlg = New frmBbkKonfigurationDialog(clFileTransmission.enTransmissionType.enBbkInvv)
        frmDlg.ShowDialog()

    End Sub
    ''' <summary>
    ''' Runs the form action "DownloadFiles" on the custom form in the header tab; any other tab
    ''' only shows a hint.
    ''' </summary>
    Public Overrides Sub MeldungRueckmeldungAbholung()

        If Not DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name = "TabMeldungInvVKopfdaten" Then
            ShowHint(_T("Die Nachrichten können nur im Reiter ""Meldungen, Allgemein"" heruntergeladen werden."))
            Return
        End If
        CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("DownloadFiles")

    End Sub
    ''' <summary>
    ''' Exchange rates are calculated by the "CalcExRate" action of the custom form in the values
    ''' tab.
    ''' </summary>
    Public Sub mnuMeldungKurseHolenBerechnen(ByVal sender As System.Object)

        If Not DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name = "TabMeldungInvVWerte" Then
            ShowHint(_T("Die Wechselkurse können nur im Reiter ""Meldungen, Werte"" abgeholt werden."))
            Return
        End If
        CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("CalcExRate")

    End Sub

    ''' <summary>
    ''' Opens the asset dialog for the selected item with no preset values and saves it only when
    ''' the user confirms with OK.
    ''' </summary>
    Public Sub mnuMeldungAssetDaten(ByVal sender As System.Object)
        Dim frm As New frmCustomFormDialog(DataBlock, "MeldungInvV_AssetDaten", _T("Bundesbank - Assets", Nothing), "", True, False, Nothing, False, False)
        Dim oInValues As New Dictionary(Of String, Object)
        Dim dr = frm.ShowAndFill(DataExplorer.ActiveTab?.SelectedItem, True, oInValues, Me)
        If dr = DialogResult.OK Then
            frm.Save(DirectCast(Nothing, clDataBlock.clSaveSession))
        End If
    End Sub

    ''' <summary>
    ''' Reports can only be created when the selected explorer item belongs to table Q3.
    ''' </summary>
    Public Overrides Sub mnuReportingConfigReportsUpdateReports(ByVal sender As System.Object)
        'Position in Tab Meldungen anlegen
        If Not MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "Q3" Then
            ShowHint(_T("Die Meldungen können nur im Reiter ""Meldungen"" aktualisiert werden."))
            Exit Sub
        End If

        Dim qry As New clSQLQueryNew
        qry.Fields.AddRange(PL.Table.Fields)
        qry.Where.AddSimplePart("P06Q2", "InvV_10390")
        'MetaReports von Meldungart MK11 finden
        Dim riMetaReports = GetPossibleReports("P06Q2,~%InvV%")

        ' The 10390 pass runs only when the meta-report list is Nothing or has entries. An empty
        ' list skips this pass.
        If riMetaReports Is Nothing OrElse riMetaReports.Count <> 0 Then
            Dim rows = qry.GetRowDataList(DataBlock)
            Using oProgress As New clProgressCallback(rows.Count)
                oProgress.Message = _T("Meldungen 10390 werden angelegt")
                oProgress.ShowDialog(Me)
                For Each rd In rows
                    oProgress.Increment()
                    ' A plan row qualifies when no list exists or when the list contains its key.
                    ' A report is created only if no ML row links this header (Q3000) to this plan
                    ' (P0000). Single quotes in both values are doubled inside the SQL literals.
                    If riMetaReports Is Nothing OrElse riMetaReports.Exists(Function(riPlan) riPlan.Key = rd.Key) Then
                        If MakeInt(DataBlock.DataEngine.GetValueFromQuery("SELECT COUNT(*) FROM AIFM_ML_Meldungen WHERE ML_MeldungsKopfID = '" & Replace(DataBlock.FieldData("Q3000").ValueString, "'", "''") & "'" _
                                                                  & vbTab & "AND ML_PlanID = '" & Replace(rd.FieldData("P0000", DataBlock).ValueString, "'", "''") & "'")) = 0 Then
                            ' The new ML row gets a counter key and the table's default owner. It
                            ' is linked to the header and the plan, marked for adding and saved at
                            ' once.
                            Dim rdML As New clRowData(New clRowIdentifier(DataBlock.DataEngine.CounterValue(DataBlock, ML.Table.TableID), ML.Table.DefaultOwner(), ML.Table.TableID))
                            rdML.SetFieldData("Q06Q3", Me.DataBlock.FieldData("Q3000"), False)
                            rdML.SetFieldData("Q06P0", rd.FieldData("P0000", DataBlock), False)
                            rdML.Status = clRowData.enRowStatus.enPreparedForAdding
                            rdML.Save(DataBlock)
                        End If
                    End If
                Next
            End Using
        End If

        qry = New clSQLQueryNew
        qry.Fields.AddRange(PL.Table.Fields)
        qry.Where.AddSimplePart("P06Q2", "InvV_10391")
        Dim rows2 = qry.GetRowDataList(DataBlock)
        Using oProgress As New clProgressCallback(rows2.Count)
            oProgress.Message = _T("Meldungen 10391 werden angelegt")
            oProgress.ShowDialog(Me)
            For Each rd In rows2
                oProgress.Increment()
                ' Unlike the 10390 pass, an empty meta-report list here lets every plan row
                ' qualify. With an empty list, no 10390 reports are created, but every missing
                ' 10391 report is.
                If riMetaReports Is Nothing OrElse riMetaReports.Count <= 0 OrElse riMetaReports.Exists(Function(riPlan) riPlan.Key = rd.Key) Then

                    If MakeInt(DataBlock.DataEngine.GetValueFromQuery("SELECT COUNT(*) FROM AIFM_ML_Meldungen WHERE ML_MeldungsKopfID = '" & Replace(DataBlock.FieldData("Q3000").ValueString, "'", "''") & "'" _
                                                                      & vbTab & "AND ML_PlanID = '" & Replace(rd.FieldData("P0000", DataBlock).ValueString, "'", "''") & "'")) = 0 Then
                        Dim rdML As New clRowData(New clRowIdentifier(DataBlock.DataEngine.CounterValue(DataBlock, ML.Table.TableID), ML.Table.DefaultOwner(), ML.Table.TableID))
                        rdML.SetFieldData("Q06Q3", Me.DataBlock.FieldData("Q3000"), False)
                        rdML.SetFieldData("Q06P0", rd.FieldData("P0000", DataBlock), False)
                        rdML.Status = clRowData.enRowStatus.enPreparedForAdding
                        rdML.Save(DataBlock)
                    End If
                End If
            Next
        End Using
        ' The explorer item is reselected so that the new reports appear.
        DataExplorer.ReselectItem()

    End Sub

    <Obsolete("mnuReportingConfigReportsUpdateReports verwenden")>
    Public Overrides Sub mnuMeldungUpdateMeldungen(sender As Object)
        ' Obsolete entry point that forwards to the new handler only with the matching right.
        If mdGlobals.RightsManager.CheckRight("mnuReportingConfigReportsUpdateReports", "") Then
            mnuReportingConfigReportsUpdateReports(sender)
        End If
    End Sub

End Class

' Shows the booked commission payouts of the accounting companies, one tab per company (and per
' currency where one is known), for the calculation term picked in the navigator. Unless the debug
' flag is set, the constructors make the form work on one paying company, asking the user for it
' if none is passed. On load the navigator gets its interval and, for single-storno terms, the
' list of booking dates. Each navigation releases the previous session lock, takes a new one for
' the term (plus company) and then calls InitPayList, which builds the tabs only when that lock
' succeeded. Closing stops a running progress on the visible tab and releases the lock.
#Region "Imports"

Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Data.SqlClient

#End Region

Public Class frmProvPayOut 
    Inherits frmManagedForm  

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        ' Translation runs after the base load, so the title set next goes through _T itself.
        mdLocalizer.TranslateControl(Me)

        Me.SetTitle(_T("Ökonomische  Zahlungsübersicht", Nothing))
    End Sub

#Region "Debugging"

    ''' <summary>
    ''' While this flag is true, no paying company is chosen, every query below stays unfiltered,
    ''' and GetInstance hands out a shared singleton form.
    ''' </summary>
    Friend Const DebugFlagShowAllDistributors As String = "DISABLE_#105523_ShowOnlyOneDistributor"

#End Region

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The paying company every query and the lock key are restricted to; empty means all
    ''' companies. It stays Nothing while the debug flag is true.
    ''' </summary>
    Private mstrSelectedAccountingMandator As String

    Public Sub New(DataBlock As clDataBlock)
        Me.New(DataBlock, Nothing)
    End Sub

    Public Sub New(DataBlock As clDataBlock, strAccountingMandator As String)
        MyBase.New(DataBlock, False)

        If Not IsDebugFlagTrue(DebugFlagShowAllDistributors, False) Then
            If IsEmpty(strAccountingMandator) Then
                ' With no company passed in, the user is asked to choose one; the second argument
                ' is passed through as given.
                strAccountingMandator = frmComboBoxBox.AskZahlfirma(DataBlock, Me, String.Empty, "23811,0")

                ' If the user still picks none, an info message is shown and Close is called from
                ' within the constructor.
                If IsEmpty(strAccountingMandator) Then
                    ShowInfo(_T("In der Liste der ""verbuchten Provisionen"" darf pro Vertriebsstruktur immer nur ein Vertriebspartner bearbeitet werden.", Nothing), Nothing)
                    Me.Close()
                End If
            End If

            mstrSelectedAccountingMandator = strAccountingMandator
        End If

        InitializeComponent()

        Initialized = True
    End Sub

    ''' <summary>
    ''' Outside the system theme, a one-pixel light grey line is drawn along the bottom edge of the
    ''' picture box as a separator.
    ''' </summary>
    Private Sub Picture1_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Picture1.Paint
        If clTheme.IsSystemTheme = False Then 
            e.Graphics.DrawLine(New Pen(Color.LightGray), 0, Picture1.Height - 1, Picture1.Width, Picture1.Height - 1)
        End If
    End Sub

    Public Shared Function GetInstance(ByVal DataBlock As clDataBlock) As frmProvPayOut
        Return GetInstance(DataBlock, Nothing)
    End Function

    ''' <summary>
    ''' With the debug flag set, one shared form built from DataBlock alone is reused and
    ''' strAccountingMandator is ignored; otherwise every call creates a new form, so several
    ''' single-company lists can be open at once.
    ''' </summary>
    Public Shared Function GetInstance(ByVal DataBlock As clDataBlock, strAccountingMandator As String) As frmProvPayOut
        If IsDebugFlagTrue(DebugFlagShowAllDistributors, False) Then
            Return CType(GetSingletonFormInstance(GetType(frmProvPayOut), New Object() {DataBlock}, False), frmProvPayOut)
        Else
            Return New frmProvPayOut(DataBlock, strAccountingMandator)
        End If
    End Function

    Private Sub frmProvisionBelege_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Navigator.Intervall = CurrentCalcTerm.TermType

        ' Only for single-storno terms are the selectable dates rebuilt from the actual booking
        ' dates; other interval types keep the navigator's own date lists.
        If Navigator.Intervall = clCalcTerms.enCalcTermTypes.CalcTermSingleStorno Then
            Navigator.PossibleDays.Clear()
            Navigator.ExistingDates.Clear()

            If Settings.DBProps.UseNewProvBookingSystem.Value Then
                If IsEmpty(mstrSelectedAccountingMandator) Then
                    ' New booking system, all companies: distinct document dates of bookings whose
                    ' target has table '50' and whose owner is any accounting company.
                    Using drAllDatesForBetreuer As DbDataReader = DataBlock.GetDataEngine.GetDataReaderFromQuery("SELECT DISTINCT BD_BelegDatum FROM Fonds_BD_Buchungsdaten INNER JOIN Agentur_BZ_AccountingTarget ON BZ_ID = BD_TargetID AND BZ_Owner = BD_Vertrieb WHERE BD_Owner IN (SELECT DISTINCT AF_FirmaID FROM Agentur_AF_Abrechnungsfirmen) AND BZ_TargetTable = '50'")

                        While drAllDatesForBetreuer.Read
                            Navigator.ExistingDates.Add(drAllDatesForBetreuer.GetDateTime(0))
                        End While
                    End Using
                Else
                    ' Same query limited to the selected company; doubling single quotes keeps the
                    ' name inside the SQL literal.
                    Using drAllDatesForBetreuer As DbDataReader = DataBlock.GetDataEngine.GetDataReaderFromQuery(_F("SELECT DISTINCT BD_BelegDatum FROM Fonds_BD_Buchungsdaten INNER JOIN Agentur_BZ_AccountingTarget ON BZ_ID = BD_TargetID AND BZ_Owner = BD_Vertrieb WHERE BD_Owner = '{0}' AND BZ_TargetTable = '50'", mstrSelectedAccountingMandator.Replace("'", "''")))

                        While drAllDatesForBetreuer.Read
                            Navigator.ExistingDates.Add(drAllDatesForBetreuer.GetDateTime(0))
                        End While
                    End Using
                End If
            Else
                If IsEmpty(mstrSelectedAccountingMandator) Then
                    ' Old booking system: distinct non-null booking dates of the BB bookings,
                    ' optionally filtered by Zahlfirma below.
                    Using drAllDatesForBetreuer As DbDataReader = DataBlock.GetDataEngine.GetDataReaderFromQuery("SELECT DISTINCT BB_BuchungsDatum FROM Agentur_BB_BetreuerBuchungen WHERE BB_BuchungsDatum IS NOT NULL ORDER BY BB_BuchungsDatum")

                        While drAllDatesForBetreuer.Read
                            Navigator.ExistingDates.Add(drAllDatesForBetreuer.GetDateTime(0))
                        End While
                    End Using
                Else
                    Using drAllDatesForBetreuer As DbDataReader = DataBlock.GetDataEngine.GetDataReaderFromQuery(_F("SELECT DISTINCT BB_BuchungsDatum FROM Agentur_BB_BetreuerBuchungen WHERE BB_BuchungsDatum IS NOT NULL AND BB_Zahlfirma = '{0}' ORDER BY BB_BuchungsDatum", mstrSelectedAccountingMandator.Replace("'", "''")))

                        While drAllDatesForBetreuer.Read
                            Navigator.ExistingDates.Add(drAllDatesForBetreuer.GetDateTime(0))
                        End While
                    End Using
                End If
            End If

            ' The term's last date is added if absent, so the CurrentDate set below is always one
            ' of the existing dates.
            If Navigator.ExistingDates.Contains(CurrentCalcTerm.LastDate) = False Then
                Navigator.ExistingDates.Add(CurrentCalcTerm.LastDate)
            End If
        End If

        Navigator.CurrentDate = CurrentCalcTerm.LastDate
    End Sub

    Private Sub frmProvision_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) _
        Handles MyBase.FormClosing

        ' Each check guards the next step: the tab must exist and hold a ucProvAbrechnungTab4 as
        ' first control before its progress is touched.
        If tcCompany IsNot Nothing AndAlso tcCompany.SelectedTab IsNot Nothing AndAlso tcCompany.SelectedTab.Controls.Count > 0 AndAlso TypeOf tcCompany.SelectedTab.Controls(0) Is ucProvAbrechnungTab4 AndAlso CType(tcCompany.SelectedTab.Controls(0), ucProvAbrechnungTab4).ucProgress.Progress IsNot Nothing Then
            ' A running calculation is terminated and the close cancelled, so the user has to
            ' close again once it has stopped.
            If CType(tcCompany.SelectedTab.Controls(0), ucProvAbrechnungTab4).ucProgress.Progress.Running Then
                CType(tcCompany.SelectedTab.Controls(0), ucProvAbrechnungTab4).ucProgress.Progress.Terminate()

                eventArgs.Cancel = True
            End If
        End If

        ' The lock is released and cleared so that a later navigation or close does not release it
        ' a second time.
        If mLock IsNot Nothing Then
            mLock.ReleaseAction()
            mLock = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Created anew in each Navigator_Navigated call before InitPayList runs, which reads Success
    ''' from it.
    ''' </summary>
    Private mLock As clSessionInfo.clLockAction = Nothing

    ''' <summary>
    ''' Builds one tab per company row when the lock succeeded; otherwise it clears the tabs and
    ''' reports who holds the lock. Errors are shown, not rethrown.
    ''' </summary>
    Private Sub InitPayList(ByVal strCalcTerm As String)
        Try
            If mLock.Success Then
                tcCompany.TabPages.Clear()
                tcCompany.ImageList = IconStore.GetImageList

                ' Fields 0 and 1 are FirmaID and ProvProcedure, so an added currency field lands
                ' at index 2.
                Dim sqlBetreuer As New clSQLQueryNew(xtbl.AF.Table, enSqlFlags.None)

                sqlBetreuer.Fields.Add(xtbl.AF.FirmaID)
                sqlBetreuer.Fields.Add(xtbl.AF.ProvProcedure)

                sqlBetreuer.Sort.Add(xtbl.AF.FirmaID)

                If IsNotEmpty(mstrSelectedAccountingMandator) Then
                    sqlBetreuer.Where.AddSimplePart(xtbl.AF.FirmaID, mstrSelectedAccountingMandator)
                End If

                Dim intCurrencyConditionIndex As Integer = -1

                ' In the new booking system, joining BD with DISTINCT and a non-empty, non-null
                ' currency gives one row per company and booking currency, e.g. two rows for a
                ' company with EUR and CHF bookings.
                If Settings.DBProps.UseNewProvBookingSystem.Value Then
                    sqlBetreuer.From.AddTable(xtbl.BD.Table, JOIN_TYPE.INNER_JOIN)

                    sqlBetreuer.Fields.Add(xtbl.BD.Currency)
                    sqlBetreuer.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(xtbl.BD.Currency))
                    sqlBetreuer.Where.AddSimplePart(xtbl.BD.Currency, Nothing, (enClause_Operator.Clause_IS Or enClause_Operator.Modifier_NOT))

                    sqlBetreuer.Distinct = True

                    intCurrencyConditionIndex = 2
                ElseIf FieldMap.ContainsKey(xtbl.AF.Currency) AndAlso IsDebugFlagTrue("ENABLE_127710_FILTER_BB_ON_AF_CURRENCY") Then
                    sqlBetreuer.Fields.Add(xtbl.AF.Currency)

                    intCurrencyConditionIndex = 2
                End If

                ' Restricts the rows to the companies the current user may see.
                RightsManager.AddFilterConditionToFilter(DataBlock, xtbl.AF.TableID, sqlBetreuer.Where)

                Dim lstBetreuerEntries As List(Of clRowData) = clDataEngine.GetRowDataList(DataBlock, sqlBetreuer.GetSQL, Nothing)

                If Settings.DBProps.UseNewProvBookingSystem.Value Then
                    ' A second query, again filtered by company and rights, joined with MN; its
                    ' third field is the concatenated member name ag_member.
                    Dim sqlBetreuerFromBD As New clSQLQueryNew(xtbl.AF.Table, enSqlFlags.None)

                    sqlBetreuerFromBD.Fields.Add(xtbl.AF.FirmaID)
                    sqlBetreuerFromBD.Fields.Add(xtbl.AF.ProvProcedure)

                    sqlBetreuerFromBD.Sort.Add(xtbl.AF.FirmaID)

                    If IsNotEmpty(mstrSelectedAccountingMandator) Then
                        sqlBetreuerFromBD.Where.AddSimplePart(xtbl.AF.FirmaID, mstrSelectedAccountingMandator)
                    End If

                    sqlBetreuerFromBD.From.AddTable(xtbl.MN.Table, JOIN_TYPE.INNER_JOIN)

                    sqlBetreuerFromBD.Fields.Add("CONCAT(MN_Vorname, ' ', MN_Name1) as ag_member")

                    sqlBetreuerFromBD.Distinct = True

                    RightsManager.AddFilterConditionToFilter(DataBlock, xtbl.AF.TableID, sqlBetreuerFromBD.Where)

                    ' For rows from this second query, index 2 yields the ag_member value, both in
                    ' the sort below and in the value handed to the tab control.
                    lstBetreuerEntries.AddRange(clDataEngine.GetRowDataList(DataBlock, sqlBetreuerFromBD.GetSQL, Nothing))

                    ' Rows are ordered by company key, then by the field at index 2, so a
                    ' company's tabs sit together.
                    lstBetreuerEntries = lstBetreuerEntries.OrderBy(Function(rd) rd.Key).ThenBy(Function(rd) rd.FieldData(rd.Fields(intCurrencyConditionIndex), Nothing).ValueString).ToList
                End If

                For Each rdBetreuer As clRowData In lstBetreuerEntries

                    Dim bRemoveTab As Boolean = False

                    ' The currency argument is passed only when a field 2 exists; otherwise
                    ' Nothing.
                    Dim ucProvAbr As New ucProvAbrechnungTab4(DataBlock, strCalcTerm, rdBetreuer.Key, bRemoveTab, If(intCurrencyConditionIndex > -1, rdBetreuer.FieldData(rdBetreuer.Fields(intCurrencyConditionIndex), Nothing).ValueString, Nothing))

                    Dim tp As New TabPage()
                    tp.Size = tpTemp.Size
                    ' Tab caption is the company key, plus "-" and the currency when one is set,
                    ' e.g. "F01-EUR"; without a currency just "F01".
                    tp.Text = rdBetreuer.Key & If(IsEmpty(ucProvAbr.Currency), "", "-" & ucProvAbr.Currency)
                    tp.Controls.Add(ucProvAbr)
                    ucProvAbr.Dock = DockStyle.Fill

                    ' A tab is skipped only when the company's Vertrieb has ended and bRemoveTab
                    ' is True; an added tab with bRemoveTab True gets the grey icon.
                    If Not ucProvAbr.Company.VertriebBeendet OrElse Not bRemoveTab Then
                        tcCompany.TabPages.Add(tp)

                        If bRemoveTab = True Then
                            tp.ImageKey = "eurogrey"
                        Else
                            tp.ImageKey = "euro"
                        End If

                        clWait.Update()
                    End If
                Next

                tpTemp.Hide()
            Else
                Dim OkToLock As Boolean = True

                ' When the lock is held by this same user, other open lists of the same fixed
                ' interval are looked for.
                If mLock.LockOwnerCreatedBy = User.UserID Then
                    For Each prov As frmProvPayOut In FindForms(Of frmProvPayOut)(False)
                        If prov.Navigator.FixedIntervall = Navigator.FixedIntervall AndAlso prov IsNot Me Then
                            'bei selbem User nachfragen, ob Neuberechnung der geöffneten Form gelten soll....
                            If ShowInfo(_T("Sicher möchten Sie fortfahren?"), _
                                        _T("Es ist bereits eine Liste mit verbuchten Provisionen dieses Abrechnungslaufes geöffnet. Aufgrund einer Neuberechnung in dieser Liste kann das Verhalten der vorhandenen Liste verändert sein."), _
                                        _T("Sie sollten diese Liste verlassen und die vorhandene Liste neu laden."), _
                                        other_buttons:={_T("Trotzdem fortfahren") & "|" & enDialogBoxResult.enOK, _
                                                        _T("Abbrechen und weiterarbeiten") & "|" & enDialogBoxResult.enCancel}) = enDialogBoxResult.enOK Then
                                ' Choosing the OK button ("Trotzdem fortfahren") closes this form
                                ' and stops here.
                                Me.Close()
                                Exit Sub
                            End If

                            ' After the cancel button, the generic lock warning below is
                            ' suppressed.
                            OkToLock = False
                        End If
                    Next
                End If

                ' Without the lock no tabs are shown.
                tcCompany.TabPages.Clear()

                If OkToLock Then
                    ShowInfo(_T("Information"), mLock.GetWarnMessage(True, True))
                End If
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on every term change: old lock released, term set, new lock taken, then the list
    ''' rebuilt.
    ''' </summary>
    Private Sub Navigator_Navigated(sender As Object) Handles Navigator.Navigated
        If mLock IsNot Nothing Then
            mLock.ReleaseAction()
            mLock = Nothing
        End If

        SetCurrentCalcTerm(Navigator.CurrentTerm)

        Dim strCalcTerm As String = CurrentCalcTerm.Term

        If IsEmpty(mstrSelectedAccountingMandator) Then
            ' The lock owner id combines the user id with the current ticks, so each navigation
            ' gets a distinct owner.
            mLock = New clSessionInfo.clLockAction(DataBlock.DataEngine, clSessionInfo.enLockAction.enProvPayOut, Settings.UID, User.UserID & "-" & Now.Ticks.ToString, Navigator.CurrentTerm)
        Else
            'sonst ist das sperrintervall nachher nicht mehr eindeutig....
            mLock = New clSessionInfo.clLockAction(DataBlock.DataEngine, clSessionInfo.enLockAction.enProvPayOut, Settings.UID, User.UserID & "-" & Now.Ticks.ToString, Navigator.CurrentTerm & "_" & mstrSelectedAccountingMandator)
        End If

        Try
            ' A failed lock is reported through mLock.Success inside InitPayList; exceptions from
            ' locking or loading are only shown.
            mLock.LockAction(8)

            If IsEmpty(mstrSelectedAccountingMandator) Then
                SetTitle(_TF(" verbuchte Provisionen  ({0})", strCalcTerm))
            Else
                ' The title names the selected company when the list is restricted to one.
                SetTitle(_TF(" verbuchte Provisionen  ({0}) zu {1}", strCalcTerm, mstrSelectedAccountingMandator))
            End If

            InitPayList(strCalcTerm)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

End Class

' Lets the user step through calculation terms: a read-only text box shows the current term
' between back and forward buttons, with an optional infinity toggle and interval menu. All state
' lives in one clCalcTerms; each setter replaces it and calls UpdateDisplay, which redraws the
' text, stores each button's target date in its Tag, enables the buttons and pushes the term to
' SlaveNavigator. User actions go through NavigateTo, so Navigating and Navigated wrap every
' user-driven change, while programmatic setters raise neither.
Imports System.ComponentModel

''' <summary>
''' Period navigator: shows a calculation term (clCalcTerms) between a back and a forward button.
''' With ExistingDates filled the buttons jump between those dates only. The infinity button
''' switches the period filter off (FilterEnabled = False); FixedIntervall then stands for the
''' period. A slave navigator follows every move.
''' </summary>
Public Class ucDateNavigator
    Inherits UserControl

    Public Event Navigating(sender As Object)
    Public Event Navigated(sender As Object)

    Public WithEvents cmdPrev As New Button With {.Text = "<", .Dock = DockStyle.Left, .Width = 24, .FlatStyle = FlatStyle.Flat}
    Public WithEvents cmdNext As New Button With {.Text = ">", .Dock = DockStyle.Right, .Width = 24, .FlatStyle = FlatStyle.Flat}
    Public WithEvents cmdInfinity As New CheckBox With {.Text = "∞", .Dock = DockStyle.Right, .Width = 28, .Appearance = Appearance.Button, .TextAlign = ContentAlignment.MiddleCenter, .Visible = False}
    Private WithEvents txtTerm As New TextBox With {.Dock = DockStyle.Fill, .ReadOnly = True, .TextAlign = HorizontalAlignment.Center}
    Private WithEvents mnuIntervall As New ContextMenuStrip

    ''' <summary>
    ''' Starts on the monthly term around today, so the text and button targets are valid before any
    ''' property is set.
    ''' </summary>
    Private moTerm As New clCalcTerms(clCalcTerms.enCalcTermTypes.enMonthly, Date.Today)
    Private mbFilterEnabled As Boolean = True
    Private mbAllowDirectEdit As Boolean
    Private mbAllowIntervallChange As Boolean

    ''' <summary>
    ''' Changes to this list take effect only at the next UpdateDisplay, which runs on any setter of
    ''' the term, interval or filter.
    ''' </summary>
    <Browsable(False)> Public ReadOnly Property ExistingDates As New List(Of Date)
    <Browsable(False)> Public ReadOnly Property PossibleDays As New List(Of Date)
    Public Property RunsOnTerms As Boolean = True
    Public Property SlaveNavigator As ucDateNavigator
    Public Property FixedIntervall As String = ""

    Public Sub New()
        ' txtTerm goes first, at the front of the z-order, so it is docked last and fills what the
        ' buttons leave; cmdNext, added after cmdInfinity, takes the far right edge.
        Controls.AddRange({txtTerm, cmdInfinity, cmdNext, cmdPrev})
        MinimumSize = New Size(140, 22)
        Height = 22
        For Each nType As clCalcTerms.enCalcTermTypes In [Enum].GetValues(GetType(clCalcTerms.enCalcTermTypes))
            Dim nItem As clCalcTerms.enCalcTermTypes = nType
            ' Every term type gets a menu entry; each handler captures its own copy of the type
            ' through nItem.
            mnuIntervall.Items.Add(mdTools.GetDescription(nType), Nothing, Sub() SetIntervallAndNavigate(nItem))
        Next
        UpdateDisplay()
    End Sub

    Public Property EnableInfinityButton As Boolean
        Get
            Return cmdInfinity.Visible
        End Get
        Set(value As Boolean)
            cmdInfinity.Visible = value
        End Set
    End Property

    Public Property FilterEnabled As Boolean
        Get
            Return mbFilterEnabled
        End Get
        Set(value As Boolean)
            mbFilterEnabled = value
            ' Keeps the toggle's state in step when the filter is set from code; after a click it
            ' is already equal.
            cmdInfinity.Checked = Not value
            UpdateDisplay()
        End Set
    End Property

    Public Property AllowDirectEdit As Boolean
        Get
            Return mbAllowDirectEdit
        End Get
        Set(value As Boolean)
            mbAllowDirectEdit = value
            txtTerm.ReadOnly = Not value
        End Set
    End Property

    Public Property AllowIntervallChange As Boolean
        Get
            Return mbAllowIntervallChange
        End Get
        Set(value As Boolean)
            mbAllowIntervallChange = value
            txtTerm.ContextMenuStrip = If(value, mnuIntervall, Nothing)
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Intervall As clCalcTerms.enCalcTermTypes
        Get
            Return moTerm.TermType
        End Get
        Set(value As clCalcTerms.enCalcTermTypes)
            ' Changes the term type but keeps LastDate, so the new term is built around the same
            ' date.
            moTerm = New clCalcTerms(value, moTerm.LastDate)
            UpdateDisplay()
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property CurrentTerm As String
        Get
            Return moTerm.Term
        End Get
        Set(value As String)
            If mdTools.IsEmpty(value) Then Exit Property
            ' Empty input is ignored above, so the current term is never replaced by a blank one.
            moTerm = New clCalcTerms(value, 0)
            UpdateDisplay()
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property CurrentDate As Date
        Get
            Return moTerm.LastDate
        End Get
        Set(value As Date)
            moTerm = New clCalcTerms(moTerm.TermType, value)
            UpdateDisplay()
        End Set
    End Property

    ''' <summary>
    ''' Property setters raise no events, so code that moves the navigator itself can report it with
    ''' this.
    ''' </summary>
    Public Sub RaiseNavigatedEvent()
        RaiseEvent Navigated(Me)
    End Sub

    ''' <summary>
    ''' The targets of both buttons: the neighbouring existing date, or the neighbouring term.
    ''' </summary>
    Private Sub UpdateDisplay()
        txtTerm.Text = If(mbFilterEnabled, moTerm.Term, FixedIntervall)
        If ExistingDates.Count > 0 Then
            ' Example: ExistingDates 15 Jan, 3 Mar and 20 May with a term from 1 Apr to 30 Apr
            ' gives Prev 3 Mar and Next 20 May; a side with no date gets Nothing and is disabled
            ' below.
            Dim arrBefore = ExistingDates.Where(Function(d) d < moTerm.FirstDate).ToList
            Dim arrAfter = ExistingDates.Where(Function(d) d > moTerm.LastDate).ToList
            cmdPrev.Tag = If(arrBefore.Count > 0, CObj(arrBefore.Max), Nothing)
            cmdNext.Tag = If(arrAfter.Count > 0, CObj(arrAfter.Min), Nothing)
        Else
            ' Without existing dates, the targets are the LastDate of the terms built from moTerm
            ' with offsets -1 and +1.
            cmdPrev.Tag = New clCalcTerms(moTerm, -1).LastDate
            cmdNext.Tag = New clCalcTerms(moTerm, 1).LastDate
        End If
        ' While the filter is off, both buttons are disabled whatever their targets.
        cmdPrev.Enabled = mbFilterEnabled AndAlso TypeOf cmdPrev.Tag Is Date
        cmdNext.Enabled = mbFilterEnabled AndAlso TypeOf cmdNext.Tag Is Date
        ' The Me check stops a navigator that is its own slave from recursing through CurrentTerm.
        If SlaveNavigator IsNot Nothing AndAlso SlaveNavigator IsNot Me Then SlaveNavigator.CurrentTerm = moTerm.Term
    End Sub

    ''' <summary>
    ''' Handlers of Navigating see the old term and handlers of Navigated the new one.
    ''' </summary>
    Private Sub NavigateTo(ByVal oAction As Action)
        RaiseEvent Navigating(Me)
        oAction()
        RaiseEvent Navigated(Me)
    End Sub

    Private Sub SetIntervallAndNavigate(ByVal nType As clCalcTerms.enCalcTermTypes)
        NavigateTo(Sub() Intervall = nType)
    End Sub

    Private Sub cmdPrev_Click(sender As Object, e As EventArgs) Handles cmdPrev.Click
        If TypeOf cmdPrev.Tag Is Date Then NavigateTo(Sub() CurrentDate = CDate(cmdPrev.Tag))
    End Sub

    Private Sub cmdNext_Click(sender As Object, e As EventArgs) Handles cmdNext.Click
        If TypeOf cmdNext.Tag Is Date Then NavigateTo(Sub() CurrentDate = CDate(cmdNext.Tag))
    End Sub

    Private Sub cmdInfinity_Click(sender As Object, e As EventArgs) Handles cmdInfinity.Click
        ' A CheckBox toggles Checked before raising Click, so the new state is read here.
        NavigateTo(Sub() FilterEnabled = Not cmdInfinity.Checked)
    End Sub

    Private Sub txtTerm_Validating(sender As Object, e As CancelEventArgs) Handles txtTerm.Validating
        ' Read-only text, an inactive filter or unchanged text need no parsing.
        If txtTerm.ReadOnly OrElse Not mbFilterEnabled OrElse txtTerm.Text = moTerm.Term Then Exit Sub
        Dim oTerm As New clCalcTerms(moTerm)
        ' Parsing runs on a copy, so a rejected entry leaves moTerm untouched; a non-empty result
        ' sets e.Cancel and keeps focus in the box.
        If mdTools.IsNotEmpty(oTerm.SetByTerm(txtTerm.Text, True)) Then
            e.Cancel = True
        Else
            NavigateTo(Sub() CurrentTerm = oTerm.Term)
        End If
    End Sub

    Private Sub txtTerm_KeyDown(sender As Object, e As KeyEventArgs) Handles txtTerm.KeyDown
        ' Enter triggers validation, so the typed term applies without leaving the box.
        If e.KeyCode = Keys.Enter Then Validate()
    End Sub
End Class

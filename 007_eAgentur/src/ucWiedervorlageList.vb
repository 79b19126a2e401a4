''' <summary>
''' Wiedervorlagen in der Seitenleiste des Hauptfensters: die Liste der Wiedervorlagen mit den
''' Filtern fällig / offen / erledigt / alle, nur zum aktuellen Datensatz und für alle Benutzer.
''' Ein Doppelklick wählt das Ziel der Wiedervorlage im Daten-Explorer aus.
''' </summary>
Public Class ucWiedervorlageList

    ''' <summary>Optionsfeld eines Listenfilters; Filter ist der Anteil an clWiedervorlageList.FilterParameters.</summary>
    Public Class WVFilterOption
        Inherits RadioButton
        ''' <summary>
        ''' A flag of enWVFilter. The List setter tests it against FilterParameters with And, and
        ''' ApplyFilter takes it from the checked option.
        ''' </summary>
        Public Property Filter As clWiedervorlageList.enWVFilter
    End Class

    ''' <summary>
    ''' Declared WithEvents, so the current list's RequeryFinished and CurrentRecordChanged refresh
    ''' the grid; setting it to Nothing drops those handlers.
    ''' </summary>
    Private WithEvents moList As clWiedervorlageList
    ''' <summary>
    ''' Set by DisposeControl, so a refresh arriving afterwards, such as one queued through
    ''' BeginInvoke, does nothing.
    ''' </summary>
    Private mbDisposing As Boolean = False

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Links each option to its filter flag; ApplyFilter and the List setter rely on these
        ' values.
        optDone_0.Filter = clWiedervorlageList.enWVFilter.enShowDue
        optDone_1.Filter = clWiedervorlageList.enWVFilter.enShowOpen
        optDone_2.Filter = clWiedervorlageList.enWVFilter.enShowDone
        optDone_3.Filter = clWiedervorlageList.enWVFilter.enShowAll
        mdLocalizer.TranslateControl(Me)
    End Sub

    Public Property List As clWiedervorlageList
        Get
            Return moList
        End Get
        Set(value As clWiedervorlageList)
            moList = value
            If moList Is Nothing Then Return
            For Each opt In {optDone_0, optDone_1, optDone_2, optDone_3}
                ' Checking an option fires Filter_CheckedChanged and thus ApplyFilter; the
                ' UpdateGrid below covers the case where no check state changed.
                If (moList.FilterParameters And opt.Filter) <> 0 Then opt.Checked = True
            Next
            chkShowAllUsers.Checked = (moList.FilterParameters And clWiedervorlageList.enWVFilter.enShowForEveryUser) <> 0
            UpdateGrid()
        End Set
    End Property

    ''' <summary>Wählt die Wiedervorlage mit der ID strWVId (Schlüssel oder Zustand) in der Liste aus.</summary>
    Public Sub ShowState(strWVId As String)
        For Each oRow As DataGridViewRow In gridWVs.Rows
            Dim oWV = TryCast(oRow.DataBoundItem, clWiedervorlage)
            If oWV IsNot Nothing AndAlso (oWV.Key = strWVId OrElse oWV.ZUID = strWVId) Then
                ' Only a visible cell can become current, hence the row's first visible cell. When
                ' no row matches, nothing changes.
                gridWVs.CurrentCell = oRow.Cells.Cast(Of DataGridViewCell).FirstOrDefault(Function(c) c.Visible)
                oRow.Selected = True
                Return
            End If
        Next
    End Sub

    Public Sub DisposeControl()
        mbDisposing = True
        ' Dropping the list first unhooks its events before Dispose.
        moList = Nothing
        Dispose()
    End Sub

    ''' <summary>Setzt die Filter der Liste aus den Optionen; die Liste fragt dann neu ab.</summary>
    Private Sub ApplyFilter()
        If moList Is Nothing Then Return
        Dim opt = {optDone_0, optDone_1, optDone_2, optDone_3}.FirstOrDefault(Function(o) o.Checked)
        ' No checked option counts as due; then the user flag is added. For example, the open
        ' option with all users checked gives enShowOpen Or enShowForEveryUser.
        Dim eFilter As clWiedervorlageList.enWVFilter = If(opt Is Nothing, clWiedervorlageList.enWVFilter.enShowDue, opt.Filter)
        eFilter = eFilter Or If(chkShowAllUsers.Checked, clWiedervorlageList.enWVFilter.enShowForEveryUser, clWiedervorlageList.enWVFilter.enShowJustMe)
        If eFilter <> moList.FilterParameters Then moList.FilterParameters = eFilter
        UpdateGrid()
    End Sub

    Private Sub UpdateGrid()
        If mbDisposing OrElse moList Is Nothing OrElse IsDisposed Then Return
        ' List events may arrive on another thread, so the refresh is posted to the UI thread.
        If InvokeRequired Then
            BeginInvoke(New Action(AddressOf UpdateGrid))
            Return
        End If
        gridWVs.DataSource = If(chkOnlyCurrent.Checked, moList.GetListCurrentRecord(), moList)
    End Sub

    Private Sub Filter_CheckedChanged(sender As Object, e As EventArgs) Handles optDone_0.CheckedChanged, optDone_1.CheckedChanged, optDone_2.CheckedChanged, optDone_3.CheckedChanged, chkShowAllUsers.CheckedChanged
        ' Switching options raises CheckedChanged twice, once for the option losing its check.
        ' That call is ignored, so the filter is applied once; the all-users box passes in both
        ' states.
        If TypeOf sender Is RadioButton AndAlso Not DirectCast(sender, RadioButton).Checked Then Return
        ApplyFilter()
    End Sub

    Private Sub chkOnlyCurrent_CheckedChanged(sender As Object, e As EventArgs) Handles chkOnlyCurrent.CheckedChanged
        UpdateGrid()
    End Sub

    Private Sub moList_Changed() Handles moList.RequeryFinished, moList.CurrentRecordChanged
        UpdateGrid()
    End Sub

    Private Sub gridWVs_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles gridWVs.CellDoubleClick
        ' RowIndex is -1 on the header row.
        If e.RowIndex < 0 Then Return
        Dim oWV = TryCast(gridWVs.Rows(e.RowIndex).DataBoundItem, clWiedervorlage)
        If oWV?.Target Is Nothing Then Return
        Try
            GetRunningMainForm().mctrDataExplorer.SelectItem(oWV.Target, False)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

End Class

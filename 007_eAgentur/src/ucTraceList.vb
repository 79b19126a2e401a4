' Shows a live, filtered list of trace entries in a grid and lets the user send the selected
' entry's message out as a query. Traces arrive through AddTrace, possibly from other threads.
' When they arrive off the control thread, or while a backlog exists, they are queued under a lock
' and drained on the control thread, so the list keeps arrival order.
' AppendTracesToListOnControlThread adds them to the bound TraceList, trims it near cnMaxList rows
' and scrolls to the last row. Filter text, search text and the on/off state are restored on load.
' The filter and search texts are saved when the control loses its parent, and the on/off state is
' saved whenever the checkbox changes.
Imports System.Windows.Forms
Imports mdTracer


Public Class ucTraceList
    Implements mdTracer.ITraceListener
    Implements IQueryAnalyzerWindow

    ''' <summary>
    ''' Row limit for TraceList. Appends that push the list past this value trigger a trim with 500
    ''' rows of headroom.
    ''' </summary>
    Public Const cnMaxList As Integer = 10000

    ''' <summary>
    ''' Data source of lvwList, assigned in frmTracerMain_Load, so changes to it show up in the
    ''' grid.
    ''' </summary>
    Public TraceList As New clBindingListView(Of clTrace)
    ''' <summary>
    ''' Raised by btnRunQuery with the editor's text, which lvwList_SelectionChanged fills from the
    ''' selected trace's Message.
    ''' </summary>
    Public Event RunQuery(ByVal strSQL As String)

    Private miStartTime As Integer = RightNow()
    ''' <summary>
    ''' Holds traces waiting for the control thread. It is only touched inside SyncLock on itself.
    ''' </summary>
    Private moPendingTracesQueue As New Queue(Of clTrace)
    ''' <summary>
    ''' A copy of txtFilter.Text kept in a field, so AddTrace can read the filter on any thread
    ''' without touching the control.
    ''' </summary>
    Private mstrTxtFilterText As String = ""

    Protected Overrides Sub OnLoad(e As System.EventArgs)
        MyBase.OnLoad(e)
        TranslateControl(Me)
    End Sub

    Public Sub AddTrace(trace As clTrace) Implements ITraceListener.AddTrace

        ' A trace is kept when either its Element or its Message contains the filter text. Traces
        ' are dropped entirely while chkTrace is unchecked.
        If trace.Element.Contains(mstrTxtFilterText) OrElse trace.Message.Contains(mstrTxtFilterText) Then
            If chkTrace.Checked Then
                ' A non-empty queue forces even a control-thread call through the queue, so the
                ' new trace cannot overtake traces still waiting there.
                If Me.InvokeRequired OrElse moPendingTracesQueue.Count > 0 Then
                    ' Queue the trace, but don't exceed memory.  
                    SyncLock moPendingTracesQueue
                        moPendingTracesQueue.Enqueue(trace)
                    End SyncLock
                    ' Each queued trace posts its own callback. The first callback to run drains
                    ' the whole queue, and later callbacks find it empty and do nothing.
                    Me.BeginInvokeIfRequired(Sub()
                                                 SyncLock moPendingTracesQueue
                                                     If moPendingTracesQueue.Count > 0 Then
                                                         AppendTracesToListOnControlThread(moPendingTracesQueue)
                                                         moPendingTracesQueue.Clear()
                                                     End If
                                                 End SyncLock
                                             End Sub)
                Else
                    AppendTracesToListOnControlThread(New clTrace() {trace})
                End If
            End If
        End If

    End Sub

    Private Sub AppendTracesToListOnControlThread(ByVal oTraces As IEnumerable(Of clTrace))
        If oTraces.Any() Then
            Try

                ' In the queued path this is the same queue already locked by the caller. Monitor
                ' locks are reentrant on one thread, so this nested lock does not block.
                SyncLock oTraces
                    ' Batches of more than five traces are wrapped in BeginUpdate/EndUpdate to
                    ' avoid repainting the grid per row.
                    If oTraces.Count > 5 Then
                        lvwList.BeginUpdate()
                        ' add new traces
                        If 500 + oTraces.Count > cnMaxList Then
                            ' Get a new list
                            If oTraces.Count >= Me.TraceList.Count Then
                                TraceList.Clear()
                                TraceList.LoadWithArray(oTraces)
                            Else
                                ' Example: a batch of 9600 traces into a list of 9800 rows calls
                                ' Truncate(0, 10100).
                                TraceList.Truncate(0, 500 + oTraces.Count)

                                TraceList.AddRange(oTraces)

                            End If
                        Else
                            TraceList.AddRange(oTraces)
                        End If
                        lvwList.EndUpdate(False)

                    Else
                        TraceList.AddRange(oTraces)
                        ' Shrink the list if it is too large.
                        If TraceList.Count > cnMaxList Then
                            lvwList.BeginUpdate()
                            ' Example: 3 traces added to a full list give 10003 rows, so
                            ' Truncate(0, 503) is called. The 500 extra rows mean the trim is not
                            ' repeated on the very next trace.
                            TraceList.Truncate(0, 500 + (TraceList.Count - cnMaxList))
                            lvwList.EndUpdate(False)
                        End If
                    End If

                End SyncLock

                ' Scroll to the end of the list
                Dim Row As Integer = lvwList.RowCount - 1
                lvwList.EnsureVisible(Row, 0)
            Catch ex As Exception
                ' Timing issue.  Ignore.
                SilentlyIgnoreException(ex)
            End Try 

        End If

    End Sub

    Public Sub txtFilter_Change() Handles txtFilter.TextChanged

        mstrTxtFilterText = txtFilter.Text

    End Sub


    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean

        Return MyBase.ProcessCmdKey(msg, keyData)

    End Function

    Private Sub ucTracerList_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not clTheme.IsSystemTheme Then
            txtSearchbox.Styling()
        End If
    End Sub

    Private Sub ucTraceList_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        ' Static flag, so the scroll to the last row happens only on the first visibility change.
        Static bInitialized As Boolean = False

        If Not bInitialized Then
            lvwList.EnsureVisible(lvwList.RowCount - 1, 0)
            bInitialized = True
        End If
    End Sub

    Private Sub frmTracerMain_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        txtFilter.Text = GetSetting("TracerFilter", "", "")
        txtSearchbox.Text = GetSetting("TracerFilter1", "", "")

        chkTrace.Checked = GetSetting("TracerONOFF", True, "")

        miStartTime = RightNow()
        ctrCodeEditor.Language = "Auto"
        lvwList.SearchTextBoxControl = txtSearchbox
        lvwList.ColumnConfiguration =
            <columns version="20150407">
                <column Name="StartTime" Width="80"/>
                <column Name="UsedTime" Format="0 000" Width="40"/>
                <column Name="Element" Width="300"/>
                <column Name="Message" Width="1500"/>
            </columns>

        lvwList.DataSource = TraceList

        ' ParentForm must already exist when the control loads. KeyPreview lets the form see keys
        ' before its child controls do.
        Me.ParentForm.KeyPreview = True

        ' Loads traces buffered before this control existed, skipping empty entries.
        TraceList.AddRange(GetTraceBuffer().Where(Function(t As clTrace) As Boolean
                                                      Return Not t.IsEmpty
                                                  End Function))

    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        TraceList.Clear()
        miStartTime = RightNow()
    End Sub

    Private Sub btnRunQuery_Click(sender As Object, e As EventArgs) Handles btnRunQuery.Click
        RaiseEvent RunQuery(ctrCodeEditor.Text)
    End Sub

    Private Sub chkTrace_CheckStateChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles chkTrace.CheckStateChanged
        If chkTrace.CheckState = CheckState.Checked Then
            ' Restarts the timing reference each time tracing is switched on.
            miStartTime = RightNow()
        End If
        SetSetting("TracerONOFF", chkTrace.Checked, "")
    End Sub

    Private Sub lvwList_SelectionChanged(sender As Object, e As EventArgs) Handles lvwList.SelectionChanged
        Try
            ctrCodeEditor.Text = If(lvwList.SelectedItem Is Nothing, Nothing, CType(lvwList.SelectedItem, clTrace).Message)
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
    End Sub

    Protected Overrides Sub OnParentChanged(e As System.EventArgs)
        MyBase.OnParentChanged(e)

        ' A null Parent means the control is being removed, which is the point where the filter
        ' texts are saved.
        If Me.Parent Is Nothing Then
            SetSetting("TracerFilter", txtFilter.Text, "")
            SetSetting("TracerFilter1", txtSearchbox.Text, "")
        End If

    End Sub

    Private Sub lvwList_RowPrePaint(sender As Object, e As DataGridViewRowPrePaintEventArgs) Handles lvwList.RowPrePaint
        ' Static, so the grid's original back color is captured once and reused to reset cells
        ' under the thresholds.
        Static strColor As Color = lvwList.DefaultCellStyle.BackColor
        ' Cell 1 is UsedTime, the second column in the configuration.
        Dim cell As DataGridViewCell = lvwList.Rows(e.RowIndex).Cells(1)

        Dim timeSpanTmpMs As Int32 = MakeInt(cell.Value)

        ' Thresholds are exclusive. For example, 75 colors the cell orange and exactly 20 keeps
        ' the default color.
        If timeSpanTmpMs > 100 Then
            cell.Style.BackColor = Color.Red
        ElseIf timeSpanTmpMs > 50 Then
            cell.Style.BackColor = Color.Orange
        ElseIf timeSpanTmpMs > 20 Then
            cell.Style.BackColor = Color.LightYellow
        Else
            cell.Style.BackColor = strColor
        End If
    End Sub

    Public Function GetDefinition() As System.Xml.Linq.XElement Implements IQueryAnalyzerWindow.GetDefinition
        ' Provides no definition to the query analyzer, and SetDefinition ignores its argument.
        Return Nothing
    End Function

    Public Sub SetDefinition(def As System.Xml.Linq.XElement) Implements IQueryAnalyzerWindow.SetDefinition
    End Sub
End Class

''' <summary>
''' Sanduhr (Wartecursor) für die Dauer eines Using-Blocks: SetHourglass zeigt sie auf dem Steuerelement bzw.
''' Formular oder, ohne eines, für die Anwendung; der zurückgegebene Wert nimmt sie beim Dispose wieder weg.
''' Geschachtelte Aufrufe zählen mit, erst der letzte Dispose stellt den Cursor zurück. _RemoveHourglass nimmt
''' alle zurück (für SetHourglass ohne Using, wie in den Skripten).
''' </summary>
Public Module mdHourglass

    Private ReadOnly moControls As New List(Of Control)
    Private mnCount As Integer
    Private mnGeneration As Integer

    Public Class clHourGlassData
        Implements IDisposable

        Private ReadOnly moControl As Control
        Private ReadOnly mnGenerationAtStart As Integer
        Private mbDisposed As Boolean

        Friend Sub New(ByVal oControl As Control, ByVal nGeneration As Integer)
            moControl = oControl
            mnGenerationAtStart = nGeneration
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If mbDisposed Then Return
            mbDisposed = True
            Release(moControl, mnGenerationAtStart)
        End Sub
    End Class

    Public Function SetHourglass(Optional ByVal oControl As Control = Nothing) As clHourGlassData
        Dim nGeneration As Integer
        SyncLock moControls
            mnCount += 1
            If oControl IsNot Nothing Then moControls.Add(oControl)
            nGeneration = mnGeneration
        End SyncLock
        ShowWaitCursor(oControl, True)
        Return New clHourGlassData(oControl, nGeneration)
    End Function

    ''' <summary> Nimmt alle Sanduhren zurück; ältere Using-Blöcke ändern danach nichts mehr.
    ''' </summary>
    Public Sub _RemoveHourglass(Optional ByVal oControl As Control = Nothing)
        Dim arrControls() As Control
        SyncLock moControls
            mnCount = 0
            mnGeneration += 1
            arrControls = moControls.Distinct().ToArray()
            moControls.Clear()
        End SyncLock
        For Each oWaiting In arrControls
            ShowWaitCursor(oWaiting, False)
        Next
        If oControl IsNot Nothing Then ShowWaitCursor(oControl, False)
        ShowWaitCursor(Nothing, False)
    End Sub

    ''' <summary>
    ''' Nimmt die Sanduhr der Anwendung für die Dauer eines Using-Blocks weg (z.B. während ein Dialog
    ''' offen ist); beim Dispose erscheint sie wieder, wenn noch eine gesetzt ist.
    ''' </summary>
    Public Function TemporaryRemoveHourglass() As IDisposable
        ShowWaitCursor(Nothing, False)
        Return New mdGlobals.clDisposable(Sub() ShowWaitCursor(Nothing, mnCount > 0))
    End Function

    Private Sub Release(ByVal oControl As Control, ByVal nGeneration As Integer)
        Dim bControlDone As Boolean
        Dim bAllDone As Boolean
        SyncLock moControls
            If nGeneration <> mnGeneration OrElse mnCount = 0 Then Return
            mnCount -= 1
            If oControl IsNot Nothing Then moControls.Remove(oControl)
            bControlDone = oControl IsNot Nothing AndAlso Not moControls.Contains(oControl)
            bAllDone = mnCount = 0
        End SyncLock
        If bControlDone Then ShowWaitCursor(oControl, False)
        If bAllDone Then ShowWaitCursor(Nothing, False)
    End Sub

    Private Sub ShowWaitCursor(ByVal oControl As Control, ByVal bWait As Boolean)
        If oControl Is Nothing Then
            Cursor.Current = If(bWait, Cursors.WaitCursor, Cursors.Default)
        ElseIf Not oControl.IsDisposed Then
            If oControl.InvokeRequired Then
                oControl.BeginInvoke(New Action(Sub() oControl.UseWaitCursor = bWait))
            Else
                oControl.UseWaitCursor = bWait
                If bWait Then Cursor.Current = Cursors.WaitCursor
            End If
        End If
    End Sub

End Module

' Keeps three registries of open forms and answers lookups against them. Managed forms are
' registered under their ObjectId, either as ordinary forms or as auto-unload forms that
' CleanupForms closes in one pass. FindForms and FindLastForm search both registries, checking
' auto-unload forms first. Singleton forms are kept separately, keyed by the simple type name, and
' are created on demand through reflection. Disposed singleton entries are pruned only when they
' are looked up. Child controls and embedded forms are swapped into a container with layout and
' redraw held back until the swap is done.
Imports System.Collections.Concurrent

Public Module mdForm

    ''' <summary>
    ''' Registered managed forms keyed by ObjectId; UnregisterForm removes an auto-unload form from
    ''' this dictionary as well.
    ''' </summary>
    Private mcolLoadedForms As New ConcurrentDictionary(Of String, frmManagedForm)
    ''' <summary>
    ''' Forms that UnloadAutoForms closes and then empties this dictionary of.
    ''' </summary>
    Private mcolAutoUnloadForms As New ConcurrentDictionary(Of String, frmManagedForm)
    ''' <summary>
    ''' One form per Type.Name, so two types with the same simple name in different namespaces share
    ''' one slot.
    ''' </summary>
    Private moSingletonForms As New Generic.Dictionary(Of String, Form)


    ''' <summary>
    ''' The Static local keeps its value across calls, so the first call returns 1, the next 2, and
    ''' so on for the life of the process.
    ''' </summary>
    Public Function GetNextId() As Long
        Static lID As Long = 0

        lID += 1
        Return lID
    End Function

    ''' <summary>
    ''' TryAdd ignores a duplicate ObjectId, so the first form registered under an ID stays
    ''' registered.
    ''' </summary>
    Public Sub RegisterForm(ByVal frm As frmManagedForm, Optional bAutoUnload As Boolean = False)
        If Not bAutoUnload Then
            mcolLoadedForms.TryAdd(frm.ObjectId, frm)
        Else
            mcolAutoUnloadForms.TryAdd(frm.ObjectId, frm)
        End If
    End Sub

    Public Sub UnregisterForm(ByVal frm As frmManagedForm)
        Dim strID As String = frm.ObjectId

        ' An auto-unload form is removed from both dictionaries; an unknown ID changes nothing and
        ' is only traced.
        If mcolAutoUnloadForms.ContainsKey(strID) Then
            mcolAutoUnloadForms.TryRemove(strID, frm)
            mcolLoadedForms.TryRemove(strID, frm)
        ElseIf mcolLoadedForms.ContainsKey(strID) Then
            mcolLoadedForms.TryRemove(strID, frm)
        Else
            TraceInfo("Form " & frm.Name & " (ID: " & strID & ") has not been registered!")
        End If

    End Sub

    Public Function FindLastForm() As Form
        ' Last Form ist der letzte zuvor aufgerufen Form, welche ausgeführt wurde
        ' Wird benötigt um in Multifunktionale Formularen zur letzten Maske zurück zu navigieren

        Dim stack As New StackTrace()
        ' Starts at frame 1 to skip this method's own frame, then walks outward through the
        ' callers.
        For i As Integer = 1 To stack.FrameCount - 1

            Dim Type As Type = stack.GetFrame(i).GetMethod.ReflectedType
            ' Walks the frame's base-type chain, so a frame in any class derived from
            ' frmManagedForm counts.
            Do
                If Type Is GetType(frmManagedForm) Then

                    For Each oList In New Collections.Generic.ICollection(Of frmManagedForm)() {mcolAutoUnloadForms.Values, mcolLoadedForms.Values}
                        For Each oFrm In oList
                            ' Needs an exact match between the frame's type and a registered
                            ' form's type; the first match, auto-unload forms first, is returned.
                            If stack.GetFrame(i).GetMethod.ReflectedType Is oFrm.GetType() Then
                                Return oFrm
                            End If
                        Next

                    Next

                    ' Only the nearest managed-form frame is considered: if no registered form has
                    ' its type, the search ends with Nothing.
                    Exit For
                End If
                Type = Type.BaseType
            Loop While Type IsNot Nothing

        Next
        Return Nothing
    End Function

    Public Function FindForms(Of t As frmManagedForm)(Optional bWithSubClasses As Boolean = False, Optional bOnlyVisibleForms As Boolean = False) As List(Of t)
        Dim lstRet As New List(Of t)

        For Each oList In New Collections.Generic.ICollection(Of frmManagedForm)() {mcolAutoUnloadForms.Values, mcolLoadedForms.Values}
            For Each oFrm In oList
                If bOnlyVisibleForms AndAlso Not oFrm.Visible Then Continue For

                ' An exact type match is always kept; a subclass of t is kept only when
                ' bWithSubClasses is set.
                If Not oFrm.GetType() Is GetType(t) Then
                    If Not bWithSubClasses OrElse Not oFrm.GetType.IsSubclassOf(GetType(t)) Then Continue For
                End If
                lstRet.Add(oFrm)
            Next

        Next

        Return lstRet

    End Function

    Private Sub UnloadAutoForms()
        ' Iterates a snapshot array because entries are removed from the dictionary inside the
        ' loop.
        For Each oFrm In mcolAutoUnloadForms.Values.ToArray
            TraceInfo("Auto-Unload Form " & oFrm.Name & " (ID: " & TypeName(oFrm) & ")")
            Try
                ' Finds the key by reference rather than by ObjectId, then removes the entry
                ' before closing.
                Dim strID As String = (From x In mcolAutoUnloadForms Where x.Value Is oFrm Select x.Key).FirstOrDefault
                If strID IsNot Nothing Then
                    mcolAutoUnloadForms.Remove(strID, Nothing)
                End If
                ' Close is marshalled onto the form's UI thread when called from another thread.
                If oFrm.InvokeRequired Then
                    oFrm.Invoke(Sub() oFrm.Close())
                Else
                    oFrm.Close()
                End If
            Catch ex As Exception
                ' Each form has its own Try, so one failing Close does not stop the rest from
                ' closing.
                SilentlyIgnoreException(ex)
            End Try
        Next
        mcolAutoUnloadForms.Clear()
    End Sub
    Private Sub CheckForms()

    End Sub
    ''' <summary>
    ''' Auto-unload forms are closed first, then CheckForms runs.
    ''' </summary>
    Public Sub CleanupForms()
        UnloadAutoForms()
        CheckForms()
    End Sub

    Public Sub LoadSubControlToControl(ByVal ctr As Control, ByVal ctrParent As Control, ByVal bFill As Boolean)

        Try
            ' Redraw of the new control and layout of the parent stay off until the Finally block,
            ' which restores both even if the swap throws.
            SetRedrawEnabled(ctr, False)
            ctrParent.SuspendLayout()
            ' A single existing child is hidden before the container is cleared.
            If ctrParent.Controls.Count = 1 Then
                ctrParent.Controls(0).Hide()
            End If

            ' A top-level Form cannot be added as a child control, so it is made a non-top-level
            ' window first.
            If TypeOf ctr Is Form Then CType(ctr, Form).TopLevel = False
            ctrParent.Controls.Clear()
            If bFill Then
                ctr.Dock = DockStyle.Fill
            Else
                ctr.Location = New Point(0, 0)
            End If
            ctrParent.Controls.Add(ctr)
            ctr.Visible = True
        Finally
            ctrParent.ResumeLayout()
            SetRedrawEnabled(ctr, True)
            ctrParent.Update()
        End Try

    End Sub

    Public Function GetSingletonFormInstance(ByVal Type As Type, Optional ByVal arrParams() As Object = Nothing, Optional ByVal bShow As Boolean = True) As Form
        Dim frm As Form

        ' An existing, undisposed instance is reused; arrParams is used only when a new instance
        ' has to be built.
        frm = GetRunningSingletonFormInstance(Type)
        If frm Is Nothing Then
            If arrParams Is Nothing Then arrParams = {}
            Try
                ' The constructor is chosen by reflection to match the types in arrParams; an
                ' empty array means the parameterless constructor.
                frm = CType(Type.InvokeMember("New", Reflection.BindingFlags.CreateInstance, Nothing, Nothing, arrParams), Form)
                AddSingletonFormInstance(Type, frm)
            Catch ex As Exception
                ShowError(ex)
            End Try
        End If

        If bShow Then
            frm.Show()
            frm.BringToFront()
        End If

        Return frm
    End Function

    Friend Sub AddSingletonFormInstance(ByVal Type As Type, ByVal frm As Form)
        ' Dictionary.Add throws on a duplicate name, so callers must first confirm through
        ' GetRunningSingletonFormInstance that no live instance is stored.
        moSingletonForms.Add(Type.Name, frm)
    End Sub

    Friend Sub RemoveSingletonFormInstance(ByVal Type As Type)
        moSingletonForms.Remove(Type.Name)
    End Sub

    ''' <summary>
    ''' For enDalmeRia the first running singleton in the order below wins, so the order of checks
    ''' sets the priority. Otherwise, or when none is running, frmMain is returned.
    ''' </summary>
    Public Function GetRunningMainForm() As frmDataExplorerForm
        If Software = mdFieldmap.enSoftware.enIxbeRen Then
            Return frmMain.GetInstance()
        ElseIf Software = mdFieldmap.enSoftware.enDalmeRia Then
            If GetRunningSingletonFormInstance(GetType(frmFrameRisiko)) IsNot Nothing Then
                Return frmFrameRisiko.GetInstance(Nothing)

            ElseIf GetRunningSingletonFormInstance(GetType(frmFrameMeldungBbkInvV)) IsNot Nothing Then
                Return frmFrameMeldungBbkInvV.GetInstance(Nothing)

            ElseIf GetRunningSingletonFormInstance(GetType(frmFrameMeldungBbkAWS)) IsNot Nothing Then
                Return frmFrameMeldungBbkAWS.GetInstance(Nothing)

            ElseIf GetRunningSingletonFormInstance(GetType(frmFrameMeldungBbkAWZEL)) IsNot Nothing Then
                Return frmFrameMeldungBbkAWZEL.GetInstance(Nothing)

            ElseIf GetRunningSingletonFormInstance(GetType(frmFrameMeldungBbkAUSWI)) IsNot Nothing Then
                Return frmFrameMeldungBbkAUSWI.GetInstance(Nothing)

            ElseIf GetRunningSingletonFormInstance(GetType(frmFrameMeldungCrs)) IsNot Nothing Then
                Return frmFrameMeldungCrs.GetInstance(Nothing)

            ElseIf GetRunningSingletonFormInstance(GetType(frmFrameMeldungFATCA)) IsNot Nothing Then
                Return frmFrameMeldungFATCA.GetInstance(Nothing)

            ElseIf GetRunningSingletonFormInstance(GetType(frmFrameMeldungFSAK)) IsNot Nothing Then
                Return frmFrameMeldungFSAK.GetInstance(Nothing)

            ElseIf GetRunningSingletonFormInstance(GetType(frmFrameMeldungDAC6)) IsNot Nothing Then
                Return frmFrameMeldungDAC6.GetInstance(Nothing)

            ElseIf GetRunningSingletonFormInstance(GetType(frmFrameMeldungAIFMD)) IsNot Nothing Then
                Return frmFrameMeldungAIFMD.GetInstance(Nothing)

            ElseIf GetRunningSingletonFormInstance(GetType(frmTaxDeclarationFEIN)) IsNot Nothing Then
                Return frmTaxDeclarationFEIN.GetInstance(Nothing)

            ElseIf GetRunningSingletonFormInstance(GetType(frmFrameShareholder)) IsNot Nothing Then
                Return frmFrameShareholder.GetInstance(Nothing)

            ElseIf GetRunningSingletonFormInstance(GetType(frmFramePlan)) IsNot Nothing Then
                Return frmFramePlan.GetInstance(Nothing)

            ElseIf GetRunningSingletonFormInstance(GetType(frmFrameThirdParties)) IsNot Nothing Then
                Return frmFrameThirdParties.GetInstance(Nothing)

            ElseIf GetRunningSingletonFormInstance(GetType(frmFrameMeldungInfoReg)) IsNot Nothing Then
                Return frmFrameMeldungInfoReg.GetInstance(Nothing)

            End If

        End If
        Return frmMain.GetInstance()
    End Function

    Public Function GetRunningSingletonFormInstance(ByVal Type As Type) As Form
        Dim frm As Form = Nothing

        If moSingletonForms.ContainsKey(Type.Name) Then
            frm = moSingletonForms(Type.Name)
            ' A disposed form is dropped from the registry here, so the next
            ' GetSingletonFormInstance builds a fresh instance.
            If frm.IsDisposed Then
                moSingletonForms.Remove(Type.Name)
                frm = Nothing
            End If
        End If

        Return frm
    End Function

End Module

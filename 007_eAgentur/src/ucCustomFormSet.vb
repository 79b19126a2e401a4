''' <summary>
''' Shows one custom form out of a set: CurrentForm, or MainForm while no special form is chosen.
''' Each form of the set is loaded once and kept; only the current one is visible.
''' </summary>
Public Class ucCustomFormSet
    Inherits ucManagedControl

    Public Event Action(Sender As Object, e As ucCustomForm.ActionEventArgs)

    Private ReadOnly moForms As New Dictionary(Of String, ucCustomForm)(StringComparer.OrdinalIgnoreCase)
    Private mstrMainForm As String = ""
    Private mstrCurrentForm As String = ""

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock)
    End Sub

    Public Property MainForm As String
        Get
            Return mstrMainForm
        End Get
        Set(value As String)
            mstrMainForm = MakeText(value)
            ShowCurrentForm()
        End Set
    End Property

    Public Property CurrentForm As String
        Get
            Return mstrCurrentForm
        End Get
        Set(value As String)
            mstrCurrentForm = MakeText(value)
            ShowCurrentForm()
        End Set
    End Property

    Private ReadOnly Property CurrentFormName As String
        Get
            Return If(IsNotEmpty(mstrCurrentForm), mstrCurrentForm, mstrMainForm)
        End Get
    End Property

    ''' <summary>The form that is shown, loaded on first use; Nothing while the set names no form.</summary>
    Public Function GetCurrentCustomForm() As ucCustomForm
        Dim strName As String = CurrentFormName
        If String.IsNullOrEmpty(strName) Then Return Nothing
        Dim oForm As ucCustomForm = Nothing
        If Not moForms.TryGetValue(strName, oForm) Then
            oForm = ucCustomForm.Factory(DataBlock, strName)
            oForm.Visible = False
            AddHandler oForm.Action, Sub(s, e) RaiseEvent Action(s, e)
            RegisterEvents(oForm)
            oForm.ReadOnly = Me.ReadOnly
            Controls.Add(oForm)
            moForms.Add(strName, oForm)
        End If
        Return oForm
    End Function

    Private Sub ShowCurrentForm()
        Dim oCurrent As ucCustomForm = GetCurrentCustomForm()
        For Each oForm In moForms.Values
            oForm.Visible = oForm Is oCurrent
        Next
        If oCurrent IsNot Nothing Then
            oCurrent.Location = Point.Empty
            Size = oCurrent.NeededScaledSize
            oCurrent.Size = Size
        End If
    End Sub
End Class

Partial Class ucMultiRowControl
    Inherits ucManagedControl

    ''' <summary>
    ''' Child implements Component Designer generated code here (instead of InitializeComponentInternal, which calls it)
    ''' </summary>
    Public MustOverride Sub InitializeComponent()

    Protected Overrides Sub Dispose(Disposing As Boolean)

        MyBase.Dispose(Disposing)

    End Sub

    ''' <summary>
    ''' Initializes the User control
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitializeComponentInternal()
        SuspendLayout()

        ' Control
        Size = New Size(356, 168)
        InitializeComponent()

        ' Form
        ResumeLayout(False)
        PerformLayout()
    End Sub

End Class

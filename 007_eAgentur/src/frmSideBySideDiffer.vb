Public Class frmSideBySideDiffer
    Inherits frmManagedForm

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Initialized = True
    End Sub

    ''' <summary>
    ''' The headers can only be set after InitializeComponent, because that call creates Differ.
    ''' </summary>
    Public Sub New(strLeftHeader As String, strRightHeader As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Differ.LeftHeader.Text = strLeftHeader
        Differ.RightHeader.Text = strRightHeader

        Initialized = True
    End Sub
    Public Sub New(ByVal oDatablock As clDataBlock, strLeftHeader As String, strRightHeader As String)
        MyBase.New(oDatablock, True)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Differ.LeftHeader.Text = strLeftHeader
        Differ.RightHeader.Text = strRightHeader

        Initialized = True
    End Sub


    Private Sub Differ_Resize(sender As Object, e As EventArgs) Handles Differ.Resize

    End Sub
    Protected Overrides Sub OnLoad(e As System.EventArgs)
        MyBase.OnLoad(e)
        Icon = SoftwareIcon
        TranslateControl(Me)
        ' The title is passed through _T, so it is translated like the control labels.
        SetTitle(_T("Dateiinhalt vergleichen", Nothing))
        Initialized = True
    End Sub
    Public Overrides Sub OnLoadSizeAndPos()
        mdFormPosition.LoadSizeAndPos(Me)
    End Sub
    ''' <summary>
    ''' Diff runs before the dialog is shown, so the dialog opens with both sides already compared.
    ''' </summary>
    Public Sub ShowDifferences(strTextLeft As String, strTextRight As String)
        Differ.Diff(strTextLeft, strTextRight)
        ShowDialogWithPos()
    End Sub
End Class

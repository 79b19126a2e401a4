Public Class frmImageComparer
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Initialized = True
    End Sub

    Public Sub New(oDatablock As clDataBlock, strLeftHeader As String, strRightHeader As String)
        MyBase.New(oDatablock, True)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Must follow InitializeComponent, which sets the labels to "Left" and "Rigth" and would
        ' overwrite these headers.
        lblLeft.Text = strLeftHeader
        lblRigth.Text = strRightHeader

        Me.Initialized = True
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Me.Icon = SoftwareIcon
        TranslateControl(Me)

        Me.SetTitle(_T("Vergleich"))
        Me.Initialized = True
    End Sub

    Public Overloads Sub ShowDifferences(imgLeft As Bitmap, imgRight As Bitmap)
        LeftFile.LoadFile(imgLeft)
        RigthFile.LoadFile(imgRight)
        ' Modal, so this returns only after the user closes the comparison.
        Me.ShowDialog()
    End Sub


End Class

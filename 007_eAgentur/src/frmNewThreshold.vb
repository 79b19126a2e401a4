''' <summary>
''' Dialog for creating a new investment limit. On load it fills its controls from data block row
''' "S3", offers two limit types in cbType and preselects the mandator from field "H0000". The
''' caller shows it with ShowInputBox and then calls AddLimit, which hands the chosen mandator key,
''' the entered name and the type key to clThreshold.AddLimit and returns the new row's identifier.
''' </summary>
Public Class frmNewThreshold
    Inherits frmManagedForm

    Public Sub New(ByVal oDatablock As clDataBlock)
        MyBase.New(oDatablock)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Initialized = True
    End Sub

    Protected Overrides Sub OnLoad(e As System.EventArgs)
        MyBase.OnLoad(e)

        Me.DataBlock.FillControls(Me.Controls, clDataBlock.enFillMode.enFillAll, Me.DataBlock.GetRow("S3"))

        ' Descriptions are listed with enLimitType value 2 first and value 1 second.
        cbType.LoadWithArray(New String() {mdTools.GetEnumDescription("clThreshold.enLimitType", 2),
                                           mdTools.GetEnumDescription("clThreshold.enLimitType", 1)}, False)
        ' Runs after FillControls, so this mandator preselection overrides whatever the fill put
        ' into cbMandator.
        cbMandator.SelectedKey = DataBlock("H0000").ValueString
        PictureBox1.Image = IconStore.GetImage("risikolimits", 48, clIconStore.enIconState.NormalIcon)

        mdLocalizer.TranslateControl(Me)
        Me.SetTitle(_T("Neue Anlagegrenze"))
    End Sub

    Private Sub Panel1_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Panel1.Paint
        ' Drawn at Height - 1 so the separator stays inside the panel's visible area.
        e.Graphics.DrawLine(New Pen(Color.LightGray), 0, Panel1.Height - 1, Panel1.Width, Panel1.Height - 1)
    End Sub

    Public Function ShowInputBox() As DialogResult
        Return ShowDialogWithPos()
    End Function

    Public Function AddLimit(ByVal parent As Form) As clRowIdentifier
        Return clThreshold.AddLimit(DataBlock, cbMandator.SelectedKey, txtName.Text, cbType.SelectedKey)
    End Function

    Private Sub cmdOK_Click(sender As System.Object, e As System.EventArgs) Handles cmdOK.Click
        Me.Close()
    End Sub

End Class

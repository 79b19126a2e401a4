<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucReportDesigner
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If

            If delaySetDistanceTimer IsNot Nothing Then
                delaySetDistanceTimer.Dispose()
                delaySetDistanceTimer = Nothing
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As New System.ComponentModel.ComponentResourceManager(GetType(ucReportDesigner))
        Me.arToolbox = New GrapeCity.ActiveReports.Design.Toolbox.Toolbox()
        Me.arDesigner = New GrapeCity.ActiveReports.Design.Designer()
        Me.arPropertyGrid = New System.Windows.Forms.PropertyGrid()
        Me.arExplorer = New GrapeCity.ActiveReports.Design.ReportExplorer.ReportExplorer()
        Me.SplitContainer1 = New ucSplitter()
        Me.SplitContainer2 = New ucSplitter()
        Me.SplitContainer3 = New ucSplitter()
        DirectCast(Me.arToolbox, System.ComponentModel.ISupportInitialize).BeginInit()
        DirectCast(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        DirectCast(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        DirectCast(Me.SplitContainer3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer3.Panel1.SuspendLayout()
        Me.SplitContainer3.Panel2.SuspendLayout()
        Me.SplitContainer3.SuspendLayout()
        Me.SuspendLayout()
        '
        'arToolbox
        '
        Me.arToolbox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.arToolbox.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.arToolbox.Location = New System.Drawing.Point(0, 0)
        Me.arToolbox.Name = "arToolbox"
        Me.arToolbox.Size = New System.Drawing.Size(163, 600)
        Me.arToolbox.TabIndex = 0
        '
        'arDesigner
        '
        Me.arDesigner.Dock = System.Windows.Forms.DockStyle.Fill
        Me.arDesigner.EnablePreview = False
        Me.arDesigner.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.arDesigner.IsDirty = False
        Me.arDesigner.Location = New System.Drawing.Point(0, 0)
        Me.arDesigner.LockControls = False
        Me.arDesigner.Name = "arDesigner"
        Me.arDesigner.PreviewPages = 10
        Me.arDesigner.PromptUser = False
        Me.arDesigner.PropertyGrid = Me.arPropertyGrid
        Me.arDesigner.ReportPartsDirectory = "C:\Users\user.EXAMPLE\Documents\ActiveReports Library"
        Me.arDesigner.ReportTabsPanelVisible = True
        Me.arDesigner.ReportTabsVisible = True
        Me.arDesigner.ShowDataSourceIcon = True
        Me.arDesigner.Size = New System.Drawing.Size(100, 600)
        Me.arDesigner.TabIndex = 2
        Me.arDesigner.Toolbox = Me.arToolbox
        Me.arDesigner.ToolBoxItem = Nothing
        '
        'arPropertyGrid
        '
        Me.arPropertyGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.arPropertyGrid.LineColor = System.Drawing.SystemColors.ScrollBar
        Me.arPropertyGrid.Location = New System.Drawing.Point(0, 0)
        Me.arPropertyGrid.Margin = New System.Windows.Forms.Padding(3, 3, 3, 4)
        Me.arPropertyGrid.Name = "arPropertyGrid"
        Me.arPropertyGrid.Size = New System.Drawing.Size(531, 345)
        Me.arPropertyGrid.TabIndex = 0
        '
        'arExplorer
        '
        Me.arExplorer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.arExplorer.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.arExplorer.Location = New System.Drawing.Point(0, 0)
        Me.arExplorer.Name = "arExplorer"
        Me.arExplorer.ReportDesigner = Me.arDesigner
        Me.arExplorer.Size = New System.Drawing.Size(531, 250)
        Me.arExplorer.TabIndex = 0
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Vertical
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.arToolbox)
        Me.SplitContainer1.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Panel1.Name = "Panel1"
        Me.SplitContainer1.Panel1.Size = New System.Drawing.Size(163, 600)
        Me.SplitContainer1.Panel1.TabIndex = 0
        Me.SplitContainer1.Panel1Collapsed = False
        Me.SplitContainer1.Panel1MinSize = 100
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.SplitContainer2)
        Me.SplitContainer1.Panel2.Location = New System.Drawing.Point(166, 0)
        Me.SplitContainer1.Panel2.Name = "Panel2"
        Me.SplitContainer1.Panel2.Size = New System.Drawing.Size(634, 600)
        Me.SplitContainer1.Panel2.TabIndex = 1
        Me.SplitContainer1.Panel2Collapsed = False
        Me.SplitContainer1.Panel2MinSize = 100
        Me.SplitContainer1.Size = New System.Drawing.Size(800, 600)
        Me.SplitContainer1.SplitterDistance = 163
        Me.SplitContainer1.SplitterMode = ucSplitter.enSplitMode.enFirst
        Me.SplitContainer1.TabIndex = 8
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.SplitContainer2.Orientation = System.Windows.Forms.Orientation.Vertical
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.arDesigner)
        Me.SplitContainer2.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Panel1.Name = "Panel1"
        Me.SplitContainer2.Panel1.Size = New System.Drawing.Size(100, 600)
        Me.SplitContainer2.Panel1.TabIndex = 0
        Me.SplitContainer2.Panel1Collapsed = False
        Me.SplitContainer2.Panel1MinSize = 100
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.SplitContainer3)
        Me.SplitContainer2.Panel2.Location = New System.Drawing.Point(103, 0)
        Me.SplitContainer2.Panel2.Name = "Panel2"
        Me.SplitContainer2.Panel2.Size = New System.Drawing.Size(531, 600)
        Me.SplitContainer2.Panel2.TabIndex = 1
        Me.SplitContainer2.Panel2Collapsed = False
        Me.SplitContainer2.Panel2MinSize = 100
        Me.SplitContainer2.Size = New System.Drawing.Size(634, 600)
        Me.SplitContainer2.SplitterDistance = 100
        Me.SplitContainer2.SplitterMode = ucSplitter.enSplitMode.enFirst
        Me.SplitContainer2.TabIndex = 0
        '
        'SplitContainer3
        '
        Me.SplitContainer3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer3.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer3.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.SplitContainer3.Name = "SplitContainer3"
        Me.SplitContainer3.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer3.Panel1
        '
        Me.SplitContainer3.Panel1.Controls.Add(Me.arExplorer)
        Me.SplitContainer3.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer3.Panel1.Name = "Panel1"
        Me.SplitContainer3.Panel1.Size = New System.Drawing.Size(531, 250)
        Me.SplitContainer3.Panel1.TabIndex = 0
        Me.SplitContainer3.Panel1Collapsed = False
        Me.SplitContainer3.Panel1MinSize = 100
        '
        'SplitContainer3.Panel2
        '
        Me.SplitContainer3.Panel2.Controls.Add(Me.arPropertyGrid)
        Me.SplitContainer3.Panel2.Location = New System.Drawing.Point(0, 255)
        Me.SplitContainer3.Panel2.Name = "Panel2"
        Me.SplitContainer3.Panel2.Size = New System.Drawing.Size(531, 345)
        Me.SplitContainer3.Panel2.TabIndex = 1
        Me.SplitContainer3.Panel2Collapsed = False
        Me.SplitContainer3.Panel2MinSize = 100
        Me.SplitContainer3.Size = New System.Drawing.Size(531, 600)
        Me.SplitContainer3.SplitterDistance = 250
        Me.SplitContainer3.SplitterMode = ucSplitter.enSplitMode.enFirst
        Me.SplitContainer3.TabIndex = 5
        '
        'ucActiveReportDesigner
        '
        Me.Controls.Add(Me.SplitContainer1)
        Me.Name = "ucActiveReportDesigner"
        Me.Size = New System.Drawing.Size(800, 600)
        DirectCast(Me.arToolbox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        DirectCast(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        DirectCast(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
        Me.SplitContainer3.Panel1.ResumeLayout(False)
        Me.SplitContainer3.Panel2.ResumeLayout(False)
        DirectCast(Me.SplitContainer3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents arDesigner As GrapeCity.ActiveReports.Design.Designer
    Private arPropertyGrid As PropertyGrid
    Private WithEvents PanelPlaceholder As Panel
    Private arToolbox As GrapeCity.ActiveReports.Design.Toolbox.Toolbox
    Private arExplorer As GrapeCity.ActiveReports.Design.ReportExplorer.ReportExplorer
    Friend WithEvents SplitContainer1 As ucSplitter
    Friend WithEvents SplitContainer2 As ucSplitter
    Friend WithEvents SplitContainer3 As ucSplitter
End Class

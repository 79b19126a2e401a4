Partial Class ucDataExplorer
    Inherits eAgentur.ucManagedControl

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        moLastActiveDataPane = Nothing
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Public WithEvents tabList As eAgentur.ucStylableTabControl
    Friend WithEvents PanelContainer As eAgentur.ucSplitter
    Friend WithEvents SplitContainerDockingForm As eAgentur.ucSplitter

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tabList = New eAgentur.ucStylableTabControl()
        Me.PanelContainer = New eAgentur.ucSplitter()
        Me.SplitContainerDockingForm = New eAgentur.ucSplitter()
        Me.PanelContainer.Panel1.SuspendLayout()
        Me.PanelContainer.SuspendLayout()
        Me.SplitContainerDockingForm.SuspendLayout()
        Me.SuspendLayout()
        '
        'tabList
        '
        Me.tabList.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabList.Location = New System.Drawing.Point(0, 0)
        Me.tabList.Name = "tabList"
        Me.tabList.SelectedIndex = 0
        Me.tabList.Size = New System.Drawing.Size(200, 22)
        Me.tabList.TabIndex = 1
        '
        'PanelContainer
        '
        Me.PanelContainer.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PanelContainer.Location = New System.Drawing.Point(0, 0)
        Me.PanelContainer.Margin = New System.Windows.Forms.Padding(6)
        Me.PanelContainer.Name = "PanelContainer"
        Me.PanelContainer.Orientation = System.Windows.Forms.Orientation.Vertical
        '
        'PanelContainer.Panel1
        '
        Me.PanelContainer.Panel1.Controls.Add(Me.SplitContainerDockingForm)
        Me.PanelContainer.Panel1.Controls.Add(Me.tabList)
        Me.PanelContainer.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.PanelContainer.Panel1.Name = "Panel1"
        Me.PanelContainer.Panel1.Size = New System.Drawing.Size(200, 820)
        Me.PanelContainer.Panel1.TabIndex = 0
        Me.PanelContainer.Panel1Collapsed = False
        Me.PanelContainer.Panel1MinSize = 100
        Me.PanelContainer.Panel2.Location = New System.Drawing.Point(203, 0)
        Me.PanelContainer.Panel2.Name = "Panel2"
        Me.PanelContainer.Panel2.Size = New System.Drawing.Size(1167, 820)
        Me.PanelContainer.Panel2.TabIndex = 1
        Me.PanelContainer.Panel2Collapsed = False
        Me.PanelContainer.Panel2MinSize = 100
        Me.PanelContainer.Size = New System.Drawing.Size(1370, 820)
        Me.PanelContainer.SplitterDistance = 200
        Me.PanelContainer.SplitterMode = eAgentur.ucSplitter.enSplitMode.enFirst
        Me.PanelContainer.TabIndex = 0
        '
        'SplitContainerDockingForm
        '
        Me.SplitContainerDockingForm.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainerDockingForm.Location = New System.Drawing.Point(0, 25)
        Me.SplitContainerDockingForm.Margin = New System.Windows.Forms.Padding(6)
        Me.SplitContainerDockingForm.Name = "SplitContainerDockingForm"
        Me.SplitContainerDockingForm.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainerDockingForm.Panel1
        '
        Me.SplitContainerDockingForm.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainerDockingForm.Panel1.Name = "Panel1"
        Me.SplitContainerDockingForm.Panel1.Size = New System.Drawing.Size(200, 795)
        Me.SplitContainerDockingForm.Panel1.TabIndex = 0
        Me.SplitContainerDockingForm.Panel1Collapsed = False
        Me.SplitContainerDockingForm.Panel1MinSize = 100
        Me.SplitContainerDockingForm.Panel2.Location = New System.Drawing.Point(0, 630)
        Me.SplitContainerDockingForm.Panel2.Name = "Panel2"
        Me.SplitContainerDockingForm.Panel2.Size = New System.Drawing.Size(894, 97)
        Me.SplitContainerDockingForm.Panel2.TabIndex = 1
        Me.SplitContainerDockingForm.Panel2Collapsed = True
        Me.SplitContainerDockingForm.Panel2MinSize = 100
        Me.SplitContainerDockingForm.Size = New System.Drawing.Size(200, 795)
        Me.SplitContainerDockingForm.SplitterDistance = 795
        Me.SplitContainerDockingForm.SplitterMode = eAgentur.ucSplitter.enSplitMode.enFirst
        Me.SplitContainerDockingForm.TabIndex = 0
        '
        'ucDataExplorer
        '
        Me.Controls.Add(Me.PanelContainer)
        Me.Name = "ucDataExplorer"
        Me.Size = New System.Drawing.Size(1370, 820)
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.PanelContainer.Panel1.ResumeLayout(False)
        Me.PanelContainer.ResumeLayout(False)
        Me.SplitContainerDockingForm.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmVertragProvision
    Inherits eAgentur.frmDataPaneForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        Static bDisposed As Boolean
        If Disposing Then
            If Not bDisposed Then
                bDisposed = True
            End If
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Public WithEvents ucCustomFormSet As ucCustomFormSet
    Public WithEvents ucMasterDetail As ucMasterDetail

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ucCustomFormSet = New eAgentur.ucCustomFormSet()
        Me.ucMasterDetail = New eAgentur.ucMasterDetail()
        Me.SplitContainer = New eAgentur.ucSplitter()
        Me.SplitContainer.Panel1.SuspendLayout()
        Me.SplitContainer.Panel2.SuspendLayout()
        Me.SplitContainer.SuspendLayout()
        Me.SuspendLayout()
        '
        'ucCustomFormSet
        '
        Me.ucCustomFormSet.Location = New System.Drawing.Point(0, 0)
        Me.ucCustomFormSet.Name = "ucCustomFormSet"
        Me.ucCustomFormSet.ReadOnly = False
        Me.ucCustomFormSet.Size = New System.Drawing.Size(261, 87)
        Me.ucCustomFormSet.TabIndex = 1
        '
        'ucMasterDetail
        '
        Me.ucMasterDetail.ControlName = Nothing
        Me.ucMasterDetail.Data = Nothing
        Me.ucMasterDetail.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ucMasterDetail.FilterOptions = Nothing
        Me.ucMasterDetail.GroupBoxText = Nothing
        Me.ucMasterDetail.Location = New System.Drawing.Point(0, 0)
        Me.ucMasterDetail.Mode = eAgentur.ucMasterDetail.enMasterDetailMode.enGrid
        Me.ucMasterDetail.Name = "ucMasterDetail"
        Me.ucMasterDetail.ReadOnly = False
        Me.ucMasterDetail.Size = New System.Drawing.Size(777, 203)
        Me.ucMasterDetail.TabIndex = 1
        '
        'SplitContainer.Panel1
        '
        Me.SplitContainer.Panel1.AutoScroll = True
        Me.SplitContainer.Panel1.Controls.Add(Me.ucCustomFormSet)
        Me.SplitContainer.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer.Panel1.Name = "Panel1"
        Me.SplitContainer.Panel1.Size = New System.Drawing.Size(777, 530)
        Me.SplitContainer.Panel1.TabIndex = 0
        '
        'SplitContainer.Panel2
        '
        Me.SplitContainer.Panel2.Controls.Add(Me.ucMasterDetail)
        Me.SplitContainer.Panel2.Location = New System.Drawing.Point(0, 533)
        Me.SplitContainer.Panel2.Name = "Panel2"
        Me.SplitContainer.Panel2.Size = New System.Drawing.Size(777, 203)
        Me.SplitContainer.Panel2.TabIndex = 1
        '
        'SplitContainer
        '
        Me.SplitContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer.Name = "SplitContainer"
        Me.SplitContainer.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.SplitContainer.Panel1Collapsed = False
        Me.SplitContainer.Panel1MinSize = 200
        Me.SplitContainer.Panel2Collapsed = False
        Me.SplitContainer.Panel2MinSize = 200
        Me.SplitContainer.Size = New System.Drawing.Size(777, 736)
        Me.SplitContainer.SplitterDistance = 530
        Me.SplitContainer.SplitterMode = ucSplitter.enSplitMode.enFirst
        Me.SplitContainer.TabIndex = 2
        '
        'frmVertragProvision
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(777, 736)
        Me.Controls.Add(Me.SplitContainer)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Location = New System.Drawing.Point(4, 23)
        Me.Name = "frmVertragProvision"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.SplitContainer.Panel1.ResumeLayout(False)
        Me.SplitContainer.Panel2.ResumeLayout(False)
        Me.SplitContainer.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SplitContainer As ucSplitter
End Class

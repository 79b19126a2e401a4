<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewData
    Inherits eAgentur.frmManagedForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmNewData))
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New eAgentur.ucMimevelPictureBox()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.cmdModePreentered = New MimevelControlsButton()
        Me.cmdModeManual = New MimevelControlsButton()
        Me.cmdModeScanBefore = New MimevelControlsButton()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdStartWebcam = New MimevelControlsButton()
        Me.BreadCrumbPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.TabManager = New eAgentur.ucTabManager()
        Me.Tab1 = New eAgentur.ucTabManagerPanel()
        Me.SplitContainerTab1 = New System.Windows.Forms.SplitContainer()
        Me.FilterTreeProduct = New eAgentur.ucFilterTree()
        Me.checkOldProducts = New eAgentur.ucCustomFormCheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtNumber = New eAgentur.ucCustomFormTextBox()
        Me.Tab2 = New eAgentur.ucTabManagerPanel()
        Me.Tab3 = New eAgentur.ucTabManagerPanel()
        Me.GroupExistingPerson = New eAgentur.ucGroupBox()
        Me.PanelSearchPerson = New System.Windows.Forms.Panel()
        Me.GroupNewCustomer = New eAgentur.ucGroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Tab4 = New eAgentur.ucTabManagerPanel()
        Me.Tab5 = New eAgentur.ucTabManagerPanel()
        Me.Tab6 = New eAgentur.ucTabManagerPanel()
        Me.Tab7 = New eAgentur.ucTabManagerPanel()
        Me.Tab8 = New eAgentur.ucTabManagerPanel()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Tab1.SuspendLayout()
        CType(Me.SplitContainerTab1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainerTab1.Panel1.SuspendLayout()
        Me.SplitContainerTab1.Panel2.SuspendLayout()
        Me.SplitContainerTab1.SuspendLayout()
        Me.Tab3.SuspendLayout()
        Me.GroupExistingPerson.SuspendLayout()
        Me.GroupNewCustomer.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Controls.Add(Me.lblStatus)
        Me.Panel1.Controls.Add(Me.lblMessage)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1008, 61)
        Me.Panel1.TabIndex = 4
        '
        'PictureBox1
        '
        Me.PictureBox1.ImageAutoDispose = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.InitialImage = Nothing
        Me.PictureBox1.Location = New System.Drawing.Point(3, 8)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(49, 50)
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.Location = New System.Drawing.Point(58, 33)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(0, 20)
        Me.lblStatus.TabIndex = 1
        '
        'lblMessage
        '
        Me.lblMessage.AutoSize = True
        Me.lblMessage.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMessage.Location = New System.Drawing.Point(58, 8)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(281, 25)
        Me.lblMessage.TabIndex = 1
        Me.lblMessage.Text = "Kunde und Vertrag erfassen"
        '
        'cmdModePreentered
        '
        Me.cmdModePreentered.Location = New System.Drawing.Point(220, 325)
        Me.cmdModePreentered.Name = "cmdModePreentered"
        Me.cmdModePreentered.Size = New System.Drawing.Size(397, 55)
        Me.cmdModePreentered.TabIndex = 0
        Me.cmdModePreentered.Text = "vorerfasste Daten nutzen"
        Me.cmdModePreentered.UseVisualStyleBackColor = True
        '
        'cmdModeManual
        '
        Me.cmdModeManual.Location = New System.Drawing.Point(220, 200)
        Me.cmdModeManual.Name = "cmdModeManual"
        Me.cmdModeManual.Size = New System.Drawing.Size(397, 55)
        Me.cmdModeManual.TabIndex = 0
        Me.cmdModeManual.Text = "Daten manuell erfassen"
        Me.cmdModeManual.UseVisualStyleBackColor = True
        '
        'cmdModeScanBefore
        '
        Me.cmdModeScanBefore.Location = New System.Drawing.Point(220, 450)
        Me.cmdModeScanBefore.Name = "cmdModeScanBefore"
        Me.cmdModeScanBefore.Size = New System.Drawing.Size(397, 55)
        Me.cmdModeScanBefore.TabIndex = 0
        Me.cmdModeScanBefore.Text = "Auftrag/Vertrag nur scannen"
        Me.cmdModeScanBefore.UseVisualStyleBackColor = True
        '
        'cmdStartWebcam
        '
        Me.cmdStartWebcam.Image = CType(resources.GetObject("cmdStartWebcam.Image"), System.Drawing.Image)
        Me.cmdStartWebcam.Location = New System.Drawing.Point(347, 36)
        Me.cmdStartWebcam.Name = "cmdStartWebcam"
        Me.cmdStartWebcam.Size = New System.Drawing.Size(21, 21)
        Me.cmdStartWebcam.TabIndex = 0
        Me.cmdStartWebcam.UseVisualStyleBackColor = True
        '
        'BreadCrumbPanel
        '
        Me.BreadCrumbPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.BreadCrumbPanel.Location = New System.Drawing.Point(0, 61)
        Me.BreadCrumbPanel.Name = "BreadCrumbPanel"
        Me.BreadCrumbPanel.Size = New System.Drawing.Size(1008, 55)
        Me.BreadCrumbPanel.TabIndex = 8
        Me.BreadCrumbPanel.WrapContents = False
        '
        'TabManager
        '
        Me.TabManager.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabManager.Location = New System.Drawing.Point(0, 116)
        Me.TabManager.Name = "TabManager"
        Me.TabManager.Size = New System.Drawing.Size(1008, 745)
        Me.TabManager.TabIndex = 9
        Me.TabManager.Visible = False
        '
        'Tab1
        '
        Me.Tab1.Controls.Add(Me.SplitContainerTab1)
        Me.Tab1.Name = "Tab1"
        Me.Tab1.Size = New System.Drawing.Size(1008, 745)
        Me.Tab1.Style = eAgentur.ucTabManager.enTabStyle.enFirst
        '
        'SplitContainerTab1
        '
        Me.SplitContainerTab1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainerTab1.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainerTab1.Name = "SplitContainerTab1"
        Me.SplitContainerTab1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainerTab1.Panel1
        '
        Me.SplitContainerTab1.Panel1.Controls.Add(Me.FilterTreeProduct)
        Me.SplitContainerTab1.Panel1.Controls.Add(Me.checkOldProducts)
        Me.SplitContainerTab1.Panel1.Controls.Add(Me.Label2)
        '
        'SplitContainerTab1.Panel2
        '
        Me.SplitContainerTab1.Panel2.Controls.Add(Me.cmdStartWebcam)
        Me.SplitContainerTab1.Panel2.Controls.Add(Me.Label1)
        Me.SplitContainerTab1.Panel2.Controls.Add(Me.txtNumber)
        Me.SplitContainerTab1.Size = New System.Drawing.Size(1002, 739)
        Me.SplitContainerTab1.SplitterDistance = 570
        Me.SplitContainerTab1.TabIndex = 8
        '
        'FilterTreeProduct
        '
        Me.FilterTreeProduct.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.FilterTreeProduct.InitialSearchCount = 100
        Me.FilterTreeProduct.Location = New System.Drawing.Point(8, 25)
        Me.FilterTreeProduct.MinimumSize = New System.Drawing.Size(346, 376)
        Me.FilterTreeProduct.Name = "FilterTreeProduct"
        Me.FilterTreeProduct.ReadOnly = False
        Me.FilterTreeProduct.Size = New System.Drawing.Size(991, 542)
        Me.FilterTreeProduct.TabIndex = 6
        '
        'checkOldProducts
        '
        Me.checkOldProducts.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.checkOldProducts.AutoSize = True
        Me.checkOldProducts.Location = New System.Drawing.Point(780, 6)
        Me.checkOldProducts.Name = "checkOldProducts"
        Me.checkOldProducts.Size = New System.Drawing.Size(210, 17)
        Me.checkOldProducts.TabIndex = 7
        Me.checkOldProducts.Text = "veraltete Produkte und Tarife anzeigen"
        Me.checkOldProducts.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(9, 6)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(112, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "1. Produktauswahl"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(9, 11)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(168, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "2. Vertragsnummer eingeben"
        '
        'txtNumber
        '
        Me.txtNumber.Alignment = HorizontalAlignment.Left
        Me.txtNumber.ControlName = Nothing
        Me.txtNumber.Data = ""
        Me.txtNumber.Format = ""
        Me.txtNumber.IconColor = System.Drawing.SystemColors.Window
        Me.txtNumber.Location = New System.Drawing.Point(12, 37)
        Me.txtNumber.Name = "txtNumber"
        Me.txtNumber.Size = New System.Drawing.Size(329, 20)
        Me.txtNumber.TabIndex = 0
        '
        'Tab2
        '
        Me.Tab2.Name = "Tab2"
        Me.Tab2.Size = New System.Drawing.Size(1008, 745)
        Me.Tab2.Style = eAgentur.ucTabManager.enTabStyle.enNormal
        '
        'Tab3
        '
        Me.Tab3.Controls.Add(Me.GroupExistingPerson)
        Me.Tab3.Controls.Add(Me.GroupNewCustomer)
        Me.Tab3.Name = "Tab3"
        Me.Tab3.Size = New System.Drawing.Size(1008, 745)
        Me.Tab3.Style = eAgentur.ucTabManager.enTabStyle.enNormal
        '
        'GroupExistingPerson
        '
        Me.GroupExistingPerson.Checked = True
        Me.GroupExistingPerson.Controls.Add(Me.PanelSearchPerson)
        Me.GroupExistingPerson.Location = New System.Drawing.Point(3, 6)
        Me.GroupExistingPerson.Name = "GroupExistingPerson"
        Me.GroupExistingPerson.Readonly = False
        Me.GroupExistingPerson.ShowCheckbox = True
        Me.GroupExistingPerson.Size = New System.Drawing.Size(846, 524)
        Me.GroupExistingPerson.TabIndex = 4
        Me.GroupExistingPerson.TabStop = False
        Me.GroupExistingPerson.Text = "Bestehenden Person/Kunde suchen und übernehmen"
        '
        'PanelSearchPerson
        '
        Me.PanelSearchPerson.AccessibleName = "Search Persons"
        Me.PanelSearchPerson.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelSearchPerson.Location = New System.Drawing.Point(3, 16)
        Me.PanelSearchPerson.Name = "PanelSearchPerson"
        Me.PanelSearchPerson.Size = New System.Drawing.Size(840, 505)
        Me.PanelSearchPerson.TabIndex = 1
        '
        'GroupNewCustomer
        '
        Me.GroupNewCustomer.Checked = False
        Me.GroupNewCustomer.Controls.Add(Me.Label3)
        Me.GroupNewCustomer.Location = New System.Drawing.Point(3, 536)
        Me.GroupNewCustomer.Name = "GroupNewCustomer"
        Me.GroupNewCustomer.Readonly = False
        Me.GroupNewCustomer.ShowCheckbox = True
        Me.GroupNewCustomer.Size = New System.Drawing.Size(846, 59)
        Me.GroupNewCustomer.TabIndex = 3
        Me.GroupNewCustomer.TabStop = False
        Me.GroupNewCustomer.Text = "Neuen Kunden übernehmen"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(9, 27)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(364, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Sie können auf der nächsten Seite die Kundendaten eingeben."
        '
        'Tab4
        '
        Me.Tab4.Name = "Tab4"
        Me.Tab4.Size = New System.Drawing.Size(1008, 745)
        Me.Tab4.Style = eAgentur.ucTabManager.enTabStyle.enNormal
        '
        'Tab5
        '
        Me.Tab5.Name = "Tab5"
        Me.Tab5.Size = New System.Drawing.Size(1008, 745)
        Me.Tab5.Style = eAgentur.ucTabManager.enTabStyle.enNormal
        '
        'Tab6
        '
        Me.Tab6.Name = "Tab6"
        Me.Tab6.Size = New System.Drawing.Size(1008, 745)
        Me.Tab6.Style = eAgentur.ucTabManager.enTabStyle.enNormal
        '
        'Tab7
        '
        Me.Tab7.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Tab7.Name = "Tab7"
        Me.Tab7.Size = New System.Drawing.Size(1008, 745)
        Me.Tab7.Style = eAgentur.ucTabManager.enTabStyle.enNormal
        '
        'Tab8
        '
        Me.Tab8.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Tab8.Name = "Tab8"
        Me.Tab8.Size = New System.Drawing.Size(1008, 745)
        Me.Tab8.Style = eAgentur.ucTabManager.enTabStyle.enLast
        '
        'frmNewData
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(1008, 861)
        Me.Controls.Add(Me.TabManager)
        Me.Controls.Add(Me.cmdModePreentered)
        Me.Controls.Add(Me.BreadCrumbPanel)
        Me.Controls.Add(Me.cmdModeManual)
        Me.Controls.Add(Me.cmdModeScanBefore)
        Me.Controls.Add(Me.Panel1)
        Me.MaximumSize = New System.Drawing.Size(1280, 1024)
        Me.MinimumSize = New System.Drawing.Size(920, 900)
        Me.Name = "frmNewData"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Tab1.ResumeLayout(False)
        Me.SplitContainerTab1.Panel1.ResumeLayout(False)
        Me.SplitContainerTab1.Panel1.PerformLayout()
        Me.SplitContainerTab1.Panel2.ResumeLayout(False)
        Me.SplitContainerTab1.Panel2.PerformLayout()
        CType(Me.SplitContainerTab1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerTab1.ResumeLayout(False)
        Me.Tab3.ResumeLayout(False)
        Me.GroupExistingPerson.ResumeLayout(False)
        Me.GroupNewCustomer.ResumeLayout(False)
        Me.GroupNewCustomer.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox1 As eAgentur.ucMimevelPictureBox
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents cmdModePreentered As MimevelControlsButton
    Friend WithEvents cmdModeManual As MimevelControlsButton
    Friend WithEvents cmdModeScanBefore As MimevelControlsButton
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents BreadCrumbPanel As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents TabManager As eAgentur.ucTabManager
    Friend WithEvents Tab1 As eAgentur.ucTabManagerPanel
    Friend WithEvents checkOldProducts As eAgentur.ucCustomFormCheckBox
    Friend WithEvents FilterTreeProduct As eAgentur.ucFilterTree
    Friend WithEvents cmdStartWebcam As MimevelControlsButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtNumber As eAgentur.ucCustomFormTextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Tab2 As eAgentur.ucTabManagerPanel
    Friend WithEvents Tab3 As eAgentur.ucTabManagerPanel
    Friend WithEvents Tab4 As eAgentur.ucTabManagerPanel
    Friend WithEvents Tab5 As eAgentur.ucTabManagerPanel
    Friend WithEvents Tab6 As eAgentur.ucTabManagerPanel
    Friend WithEvents Tab7 As eAgentur.ucTabManagerPanel
    Friend WithEvents Tab8 As eAgentur.ucTabManagerPanel
    Friend WithEvents PanelSearchPerson As System.Windows.Forms.Panel
    Friend WithEvents SplitContainerTab1 As System.Windows.Forms.SplitContainer
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents GroupExistingPerson As eAgentur.ucGroupBox
    Friend WithEvents GroupNewCustomer As eAgentur.ucGroupBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
End Class

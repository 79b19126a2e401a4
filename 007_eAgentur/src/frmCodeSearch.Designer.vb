<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmCodeSearch
    Inherits frmManagedForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCodeSearch))
        Me.cmdFind = New eAgentur.MimevelControlsButton()
        Me.AllTypes = New eAgentur.MimevelControlsButton()
        Me.NoTypes = New eAgentur.MimevelControlsButton()
        Me.AllTables = New eAgentur.MimevelControlsButton()
        Me.NoTables = New eAgentur.MimevelControlsButton()
        Me.GroupTypes = New eAgentur.ucGroupBox()
        Me.chCS = New eAgentur.ucCustomFormCheckBox()
        Me.chkJsx = New eAgentur.ucCustomFormCheckBox()
        Me.chkJava = New eAgentur.ucCustomFormCheckBox()
        Me.chkHTML = New eAgentur.ucCustomFormCheckBox()
        Me.chkRPX = New eAgentur.ucCustomFormCheckBox()
        Me.chkXML = New eAgentur.ucCustomFormCheckBox()
        Me.chkSQL = New eAgentur.ucCustomFormCheckBox()
        Me.chkVB = New eAgentur.ucCustomFormCheckBox()
        Me.txtSearchText = New eAgentur.ucCustomFormTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupTables = New eAgentur.ucGroupBox()
        Me.chkTable9H = New eAgentur.ucCustomFormCheckBox()
        Me.chkTable93 = New eAgentur.ucCustomFormCheckBox()
        Me.chkTable59 = New eAgentur.ucCustomFormCheckBox()
        Me.chkTable91 = New eAgentur.ucCustomFormCheckBox()
        Me.chkTable90 = New eAgentur.ucCustomFormCheckBox()
        Me.chkTable62 = New eAgentur.ucCustomFormCheckBox()
        Me.chkTable33 = New eAgentur.ucCustomFormCheckBox()
        Me.chkTableA2 = New eAgentur.ucCustomFormCheckBox()
        Me.chkTable9E = New eAgentur.ucCustomFormCheckBox()
        Me.chkRegExp = New eAgentur.ucCustomFormCheckBox()
        Me.GroupTypes.SuspendLayout()
        Me.GroupTables.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdFind
        '
        Me.cmdFind.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdFind.Location = New System.Drawing.Point(7, 312)
        Me.cmdFind.Name = "cmdFind"
        Me.cmdFind.Size = New System.Drawing.Size(386, 35)
        Me.cmdFind.TabIndex = 13
        Me.cmdFind.Text = "Suchen"
        Me.cmdFind.UseVisualStyleBackColor = True
        '
        'AllTypes
        '
        Me.AllTypes.BackColor = System.Drawing.SystemColors.Window
        Me.AllTypes.Cursor = System.Windows.Forms.Cursors.Default
        Me.AllTypes.ForeColor = System.Drawing.SystemColors.WindowText
        Me.AllTypes.Image = CType(resources.GetObject("AllTypes.Image"), System.Drawing.Image)
        Me.AllTypes.Location = New System.Drawing.Point(5, 19)
        Me.AllTypes.Name = "AllTypes"
        Me.AllTypes.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.AllTypes.Size = New System.Drawing.Size(30, 25)
        Me.AllTypes.TabIndex = 33
        Me.AllTypes.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.AllTypes.UseVisualStyleBackColor = False
        '
        'NoTypes
        '
        Me.NoTypes.BackColor = System.Drawing.SystemColors.Window
        Me.NoTypes.Cursor = System.Windows.Forms.Cursors.Default
        Me.NoTypes.ForeColor = System.Drawing.SystemColors.WindowText
        Me.NoTypes.Image = CType(resources.GetObject("NoTypes.Image"), System.Drawing.Image)
        Me.NoTypes.Location = New System.Drawing.Point(41, 19)
        Me.NoTypes.Name = "NoTypes"
        Me.NoTypes.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.NoTypes.Size = New System.Drawing.Size(30, 25)
        Me.NoTypes.TabIndex = 34
        Me.NoTypes.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.NoTypes.UseVisualStyleBackColor = False
        '
        'AllTables
        '
        Me.AllTables.BackColor = System.Drawing.SystemColors.Window
        Me.AllTables.Cursor = System.Windows.Forms.Cursors.Default
        Me.AllTables.ForeColor = System.Drawing.SystemColors.WindowText
        Me.AllTables.Image = CType(resources.GetObject("AllTables.Image"), System.Drawing.Image)
        Me.AllTables.Location = New System.Drawing.Point(5, 19)
        Me.AllTables.Name = "AllTables"
        Me.AllTables.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.AllTables.Size = New System.Drawing.Size(30, 25)
        Me.AllTables.TabIndex = 31
        Me.AllTables.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.AllTables.UseVisualStyleBackColor = False
        '
        'NoTables
        '
        Me.NoTables.BackColor = System.Drawing.SystemColors.Window
        Me.NoTables.Cursor = System.Windows.Forms.Cursors.Default
        Me.NoTables.ForeColor = System.Drawing.SystemColors.WindowText
        Me.NoTables.Image = CType(resources.GetObject("NoTables.Image"), System.Drawing.Image)
        Me.NoTables.Location = New System.Drawing.Point(41, 19)
        Me.NoTables.Name = "NoTables"
        Me.NoTables.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.NoTables.Size = New System.Drawing.Size(30, 25)
        Me.NoTables.TabIndex = 32
        Me.NoTables.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.NoTables.UseVisualStyleBackColor = False
        '
        'GroupTypes
        '
        Me.GroupTypes.Checked = True
        Me.GroupTypes.Controls.Add(Me.chCS)
        Me.GroupTypes.Controls.Add(Me.NoTypes)
        Me.GroupTypes.Controls.Add(Me.AllTypes)
        Me.GroupTypes.Controls.Add(Me.chkJsx)
        Me.GroupTypes.Controls.Add(Me.chkJava)
        Me.GroupTypes.Controls.Add(Me.chkHTML)
        Me.GroupTypes.Controls.Add(Me.chkRPX)
        Me.GroupTypes.Controls.Add(Me.chkXML)
        Me.GroupTypes.Controls.Add(Me.chkSQL)
        Me.GroupTypes.Controls.Add(Me.chkVB)
        Me.GroupTypes.Location = New System.Drawing.Point(206, 32)
        Me.GroupTypes.Name = "GroupTypes"
        Me.GroupTypes.Readonly = False
        Me.GroupTypes.ShowCheckbox = False
        Me.GroupTypes.Size = New System.Drawing.Size(190, 274)
        Me.GroupTypes.TabIndex = 8
        Me.GroupTypes.TabStop = False
        Me.GroupTypes.Text = "Suche in Code-Arten"
        '
        'chCS
        '
        Me.chCS.AutoSize = True
        Me.chCS.Caption = "C#"
        Me.chCS.ControlName = Nothing
        Me.chCS.Data = False
        Me.chCS.Location = New System.Drawing.Point(9, 76)
        Me.chCS.Name = "chCS"
        Me.chCS.Size = New System.Drawing.Size(40, 17)
        Me.chCS.TabIndex = 15
        Me.chCS.Tag = "cs"
        Me.chCS.Text = "C#"
        Me.chCS.UseVisualStyleBackColor = True
        Me.chCS.Value = False
        '
        'chkJsx
        '
        Me.chkJsx.AutoSize = True
        Me.chkJsx.Caption = "JSX"
        Me.chkJsx.ControlName = Nothing
        Me.chkJsx.Data = False
        Me.chkJsx.Location = New System.Drawing.Point(9, 215)
        Me.chkJsx.Name = "chkJsx"
        Me.chkJsx.Size = New System.Drawing.Size(45, 17)
        Me.chkJsx.TabIndex = 14
        Me.chkJsx.Tag = "jsx"
        Me.chkJsx.Text = "JSX"
        Me.chkJsx.UseVisualStyleBackColor = True
        Me.chkJsx.Value = False
        '
        'chkJava
        '
        Me.chkJava.AutoSize = True
        Me.chkJava.Caption = "Java"
        Me.chkJava.ControlName = Nothing
        Me.chkJava.Data = False
        Me.chkJava.Location = New System.Drawing.Point(9, 192)
        Me.chkJava.Name = "chkJava"
        Me.chkJava.Size = New System.Drawing.Size(49, 17)
        Me.chkJava.TabIndex = 13
        Me.chkJava.Tag = "java"
        Me.chkJava.Text = "Java"
        Me.chkJava.UseVisualStyleBackColor = True
        Me.chkJava.Value = False
        '
        'chkHTML
        '
        Me.chkHTML.AutoSize = True
        Me.chkHTML.Caption = "HTML"
        Me.chkHTML.ControlName = Nothing
        Me.chkHTML.Data = False
        Me.chkHTML.Location = New System.Drawing.Point(9, 168)
        Me.chkHTML.Name = "chkHTML"
        Me.chkHTML.Size = New System.Drawing.Size(56, 17)
        Me.chkHTML.TabIndex = 12
        Me.chkHTML.Tag = "html"
        Me.chkHTML.Text = "HTML"
        Me.chkHTML.UseVisualStyleBackColor = True
        Me.chkHTML.Value = False
        '
        'chkRPX
        '
        Me.chkRPX.AutoSize = True
        Me.chkRPX.Caption = "RPX"
        Me.chkRPX.ControlName = Nothing
        Me.chkRPX.Data = False
        Me.chkRPX.Location = New System.Drawing.Point(9, 145)
        Me.chkRPX.Name = "chkRPX"
        Me.chkRPX.Size = New System.Drawing.Size(48, 17)
        Me.chkRPX.TabIndex = 12
        Me.chkRPX.Tag = "rpx"
        Me.chkRPX.Text = "RPX"
        Me.chkRPX.UseVisualStyleBackColor = True
        Me.chkRPX.Value = False
        '
        'chkXML
        '
        Me.chkXML.AutoSize = True
        Me.chkXML.Caption = "XML"
        Me.chkXML.ControlName = Nothing
        Me.chkXML.Data = False
        Me.chkXML.Location = New System.Drawing.Point(9, 122)
        Me.chkXML.Name = "chkXML"
        Me.chkXML.Size = New System.Drawing.Size(48, 17)
        Me.chkXML.TabIndex = 11
        Me.chkXML.Tag = "xml"
        Me.chkXML.Text = "XML"
        Me.chkXML.UseVisualStyleBackColor = True
        Me.chkXML.Value = False
        '
        'chkSQL
        '
        Me.chkSQL.AutoSize = True
        Me.chkSQL.Caption = "SQL"
        Me.chkSQL.ControlName = Nothing
        Me.chkSQL.Data = False
        Me.chkSQL.Location = New System.Drawing.Point(9, 99)
        Me.chkSQL.Name = "chkSQL"
        Me.chkSQL.Size = New System.Drawing.Size(47, 17)
        Me.chkSQL.TabIndex = 10
        Me.chkSQL.Tag = "sql"
        Me.chkSQL.Text = "SQL"
        Me.chkSQL.UseVisualStyleBackColor = True
        Me.chkSQL.Value = False
        '
        'chkVB
        '
        Me.chkVB.AutoSize = True
        Me.chkVB.Caption = "Visual Basic"
        Me.chkVB.Checked = True
        Me.chkVB.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkVB.ControlName = Nothing
        Me.chkVB.Data = True
        Me.chkVB.Location = New System.Drawing.Point(9, 53)
        Me.chkVB.Name = "chkVB"
        Me.chkVB.Size = New System.Drawing.Size(83, 17)
        Me.chkVB.TabIndex = 9
        Me.chkVB.Tag = "vb"
        Me.chkVB.Text = "Visual Basic"
        Me.chkVB.UseVisualStyleBackColor = True
        Me.chkVB.Value = True
        '
        'txtSearchText
        '
        Me.txtSearchText.Data = ""
        Me.txtSearchText.IconColor = System.Drawing.SystemColors.Window
        Me.txtSearchText.Location = New System.Drawing.Point(59, 6)
        Me.txtSearchText.Name = "txtSearchText"
        Me.txtSearchText.Size = New System.Drawing.Size(282, 20)
        Me.txtSearchText.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(41, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Suche:"
        '
        'GroupTables
        '
        Me.GroupTables.Checked = True
        Me.GroupTables.Controls.Add(Me.chkTable9H)
        Me.GroupTables.Controls.Add(Me.chkTable93)
        Me.GroupTables.Controls.Add(Me.chkTable59)
        Me.GroupTables.Controls.Add(Me.chkTable91)
        Me.GroupTables.Controls.Add(Me.chkTable90)
        Me.GroupTables.Controls.Add(Me.NoTables)
        Me.GroupTables.Controls.Add(Me.AllTables)
        Me.GroupTables.Controls.Add(Me.chkTable62)
        Me.GroupTables.Controls.Add(Me.chkTable33)
        Me.GroupTables.Controls.Add(Me.chkTableA2)
        Me.GroupTables.Controls.Add(Me.chkTable9E)
        Me.GroupTables.Location = New System.Drawing.Point(10, 32)
        Me.GroupTables.Name = "GroupTables"
        Me.GroupTables.Readonly = False
        Me.GroupTables.ShowCheckbox = False
        Me.GroupTables.Size = New System.Drawing.Size(190, 274)
        Me.GroupTables.TabIndex = 2
        Me.GroupTables.TabStop = False
        Me.GroupTables.Text = "Suche in Tabellen"
        '
        'chkTable9H
        '
        Me.chkTable9H.AutoSize = True
        Me.chkTable9H.Caption = "9H (Webscripte)"
        Me.chkTable9H.Checked = True
        Me.chkTable9H.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTable9H.ControlName = Nothing
        Me.chkTable9H.Data = True
        Me.chkTable9H.Location = New System.Drawing.Point(6, 214)
        Me.chkTable9H.Name = "chkTable9H"
        Me.chkTable9H.Size = New System.Drawing.Size(103, 17)
        Me.chkTable9H.TabIndex = 9
        Me.chkTable9H.Tag = "9H"
        Me.chkTable9H.Text = "9H (Webscripte)"
        Me.chkTable9H.UseVisualStyleBackColor = True
        Me.chkTable9H.Value = True
        '
        'chkTable93
        '
        Me.chkTable93.AutoSize = True
        Me.chkTable93.Caption = "93 (interner Code)"
        Me.chkTable93.Checked = True
        Me.chkTable93.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTable93.ControlName = Nothing
        Me.chkTable93.Data = True
        Me.chkTable93.Location = New System.Drawing.Point(6, 168)
        Me.chkTable93.Name = "chkTable93"
        Me.chkTable93.Size = New System.Drawing.Size(110, 17)
        Me.chkTable93.TabIndex = 8
        Me.chkTable93.Tag = "93"
        Me.chkTable93.Text = "93 (interner Code)"
        Me.chkTable93.UseVisualStyleBackColor = True
        Me.chkTable93.Value = True
        '
        'chkTable59
        '
        Me.chkTable59.AutoSize = True
        Me.chkTable59.Caption = "59 (Mitarb.-Kostenarten)"
        Me.chkTable59.Checked = True
        Me.chkTable59.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTable59.ControlName = Nothing
        Me.chkTable59.Data = True
        Me.chkTable59.Location = New System.Drawing.Point(6, 75)
        Me.chkTable59.Name = "chkTable59"
        Me.chkTable59.Size = New System.Drawing.Size(139, 17)
        Me.chkTable59.TabIndex = 4
        Me.chkTable59.Tag = "59"
        Me.chkTable59.Text = "59 (Mitarb.-Kostenarten)"
        Me.chkTable59.UseVisualStyleBackColor = True
        Me.chkTable59.Value = True
        '
        'chkTable91
        '
        Me.chkTable91.AutoSize = True
        Me.chkTable91.Caption = "91 (Oberflächen)"
        Me.chkTable91.Checked = True
        Me.chkTable91.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTable91.ControlName = Nothing
        Me.chkTable91.Data = True
        Me.chkTable91.Location = New System.Drawing.Point(6, 144)
        Me.chkTable91.Name = "chkTable91"
        Me.chkTable91.Size = New System.Drawing.Size(105, 17)
        Me.chkTable91.TabIndex = 7
        Me.chkTable91.Tag = "91"
        Me.chkTable91.Text = "91 (Oberflächen)"
        Me.chkTable91.UseVisualStyleBackColor = True
        Me.chkTable91.Value = True
        '
        'chkTable90
        '
        Me.chkTable90.AutoSize = True
        Me.chkTable90.Caption = "90 (Berichte)"
        Me.chkTable90.Checked = True
        Me.chkTable90.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTable90.ControlName = Nothing
        Me.chkTable90.Data = True
        Me.chkTable90.Location = New System.Drawing.Point(6, 121)
        Me.chkTable90.Name = "chkTable90"
        Me.chkTable90.Size = New System.Drawing.Size(86, 17)
        Me.chkTable90.TabIndex = 6
        Me.chkTable90.Tag = "90"
        Me.chkTable90.Text = "90 (Berichte)"
        Me.chkTable90.UseVisualStyleBackColor = True
        Me.chkTable90.Value = True
        '
        'chkTable62
        '
        Me.chkTable62.AutoSize = True
        Me.chkTable62.Caption = "62 (Abrechnungs-Typen)"
        Me.chkTable62.Checked = True
        Me.chkTable62.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTable62.ControlName = Nothing
        Me.chkTable62.Data = True
        Me.chkTable62.Location = New System.Drawing.Point(6, 98)
        Me.chkTable62.Name = "chkTable62"
        Me.chkTable62.Size = New System.Drawing.Size(143, 17)
        Me.chkTable62.TabIndex = 5
        Me.chkTable62.Tag = "62"
        Me.chkTable62.Text = "62 (Abrechnungs-Typen)"
        Me.chkTable62.UseVisualStyleBackColor = True
        Me.chkTable62.Value = True
        '
        'chkTable33
        '
        Me.chkTable33.AutoSize = True
        Me.chkTable33.Caption = "33 (Provisions-Typen)"
        Me.chkTable33.Checked = True
        Me.chkTable33.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTable33.ControlName = Nothing
        Me.chkTable33.Data = True
        Me.chkTable33.Location = New System.Drawing.Point(6, 52)
        Me.chkTable33.Name = "chkTable33"
        Me.chkTable33.Size = New System.Drawing.Size(128, 17)
        Me.chkTable33.TabIndex = 3
        Me.chkTable33.Tag = "33"
        Me.chkTable33.Text = "33 (Provisions-Typen)"
        Me.chkTable33.UseVisualStyleBackColor = True
        Me.chkTable33.Value = True
        '
        'chkTableA2
        '
        Me.chkTableA2.AutoSize = True
        Me.chkTableA2.Caption = "A2 (Prozessübergänge)"
        Me.chkTableA2.Checked = True
        Me.chkTableA2.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTableA2.ControlName = Nothing
        Me.chkTableA2.Data = True
        Me.chkTableA2.Location = New System.Drawing.Point(6, 237)
        Me.chkTableA2.Name = "chkTableA2"
        Me.chkTableA2.Size = New System.Drawing.Size(136, 17)
        Me.chkTableA2.TabIndex = 11
        Me.chkTableA2.Tag = "A2"
        Me.chkTableA2.Text = "A2 (Prozessübergänge)"
        Me.chkTableA2.UseVisualStyleBackColor = True
        Me.chkTableA2.Value = True
        '
        'chkTable9E
        '
        Me.chkTable9E.AutoSize = True
        Me.chkTable9E.Caption = "9E (Kampagnen)"
        Me.chkTable9E.Checked = True
        Me.chkTable9E.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTable9E.ControlName = Nothing
        Me.chkTable9E.Data = True
        Me.chkTable9E.Location = New System.Drawing.Point(6, 191)
        Me.chkTable9E.Name = "chkTable9E"
        Me.chkTable9E.Size = New System.Drawing.Size(105, 17)
        Me.chkTable9E.TabIndex = 10
        Me.chkTable9E.Tag = "9E"
        Me.chkTable9E.Text = "9E (Kampagnen)"
        Me.chkTable9E.UseVisualStyleBackColor = True
        Me.chkTable9E.Value = True
        '
        'chkRegExp
        '
        Me.chkRegExp.AutoSize = True
        Me.chkRegExp.Caption = "RegEx"
        Me.chkRegExp.ControlName = Nothing
        Me.chkRegExp.Data = False
        Me.chkRegExp.Location = New System.Drawing.Point(347, 8)
        Me.chkRegExp.Name = "chkRegExp"
        Me.chkRegExp.Size = New System.Drawing.Size(58, 17)
        Me.chkRegExp.TabIndex = 35
        Me.chkRegExp.Text = "RegEx"
        Me.chkRegExp.UseVisualStyleBackColor = True
        Me.chkRegExp.Value = False
        '
        'frmCodeSearch
        '
        Me.AcceptButton = Me.cmdFind
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(417, 352)
        Me.Controls.Add(Me.chkRegExp)
        Me.Controls.Add(Me.cmdFind)
        Me.Controls.Add(Me.GroupTypes)
        Me.Controls.Add(Me.txtSearchText)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.GroupTables)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCodeSearch"
        Me.Text = "Suchen über Code-Elemente"
        Me.GroupTypes.ResumeLayout(False)
        Me.GroupTypes.PerformLayout()
        Me.GroupTables.ResumeLayout(False)
        Me.GroupTables.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupTables As eAgentur.ucGroupBox
    Friend WithEvents chkTable91 As eAgentur.ucCustomFormCheckBox
    Friend WithEvents chkTable90 As eAgentur.ucCustomFormCheckBox
    Friend WithEvents chkTable62 As eAgentur.ucCustomFormCheckBox
    Friend WithEvents chkTable33 As eAgentur.ucCustomFormCheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtSearchText As eAgentur.ucCustomFormTextBox
    Friend WithEvents GroupTypes As eAgentur.ucGroupBox
    Friend WithEvents chkRPX As eAgentur.ucCustomFormCheckBox
    Friend WithEvents chkXML As eAgentur.ucCustomFormCheckBox
    Friend WithEvents chkSQL As eAgentur.ucCustomFormCheckBox
    Friend WithEvents chkVB As eAgentur.ucCustomFormCheckBox
    Friend WithEvents cmdFind As eAgentur.MimevelControlsButton
    Friend WithEvents chkTable59 As eAgentur.ucCustomFormCheckBox
    Friend WithEvents chkTable93 As eAgentur.ucCustomFormCheckBox
    Friend WithEvents chkHTML As eAgentur.ucCustomFormCheckBox
    Public WithEvents AllTables As eAgentur.MimevelControlsButton
    Public WithEvents NoTables As eAgentur.MimevelControlsButton
    Public WithEvents AllTypes As eAgentur.MimevelControlsButton
    Public WithEvents NoTypes As eAgentur.MimevelControlsButton
    Friend WithEvents chkRegExp As eAgentur.ucCustomFormCheckBox
    Friend WithEvents chkJava As eAgentur.ucCustomFormCheckBox
    Friend WithEvents chkTable9H As eAgentur.ucCustomFormCheckBox
    Friend WithEvents chkJsx As eAgentur.ucCustomFormCheckBox
    Friend WithEvents chCS As eAgentur.ucCustomFormCheckBox
    Friend WithEvents chkTableA2 As eAgentur.ucCustomFormCheckBox
    Friend WithEvents chkTable9E As eAgentur.ucCustomFormCheckBox
End Class

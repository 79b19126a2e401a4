<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmImageComparer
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
        Me.LeftFile = New garveLin.DMS.ucFileViewer()
        Me.RigthFile = New garveLin.DMS.ucFileViewer()
        Me.lblLeft = New Label()
        Me.lblRigth = New Label()
        Me.TableLayoutPanel1 = New TableLayoutPanel()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'LeftFile
        '
        Me.LeftFile.Dock = DockStyle.Fill
        Me.LeftFile.FileName = Nothing
        Me.LeftFile.Location = New System.Drawing.Point(3, 26)
        Me.LeftFile.Margin = New Padding(3, 3, 5, 3)
        Me.LeftFile.Name = "LeftFile"
        Me.LeftFile.ReadOnly = False
        Me.LeftFile.ShowPrintButton = True
        Me.LeftFile.ShowDisplayFormularFieldsButton = False
        Me.LeftFile.ShowDisplaySignatureFieldsButton = False
        Me.LeftFile.Size = New System.Drawing.Size(403, 741)
        Me.LeftFile.TabIndex = 0
        '
        'RigthFile
        '
        Me.RigthFile.Dock = DockStyle.Fill
        Me.RigthFile.FileName = Nothing
        Me.RigthFile.Location = New System.Drawing.Point(416, 26)
        Me.RigthFile.Margin = New Padding(5, 3, 3, 3)
        Me.RigthFile.Name = "RigthFile"
        Me.RigthFile.ReadOnly = False
        Me.RigthFile.ShowPrintButton = True
        Me.RigthFile.ShowDisplayFormularFieldsButton = False
        Me.RigthFile.ShowDisplaySignatureFieldsButton = False
        Me.RigthFile.Size = New System.Drawing.Size(403, 741)
        Me.RigthFile.TabIndex = 1
        '
        'lblLeft
        '
        Me.lblLeft.BackColor = System.Drawing.SystemColors.Window
        Me.lblLeft.Location = New System.Drawing.Point(3, 0)
        Me.lblLeft.Name = "lblLeft"
        Me.lblLeft.Size = New System.Drawing.Size(405, 23)
        Me.lblLeft.TabIndex = 2
        Me.lblLeft.Text = "Left"
        Me.lblLeft.TextAlign = ContentAlignment.MiddleCenter
        '
        'lblRigth
        '
        Me.lblRigth.BackColor = System.Drawing.SystemColors.Window
        Me.lblRigth.Location = New System.Drawing.Point(414, 0)
        Me.lblRigth.Name = "lblRigth"
        Me.lblRigth.Size = New System.Drawing.Size(405, 23)
        Me.lblRigth.TabIndex = 3
        Me.lblRigth.Text = "Rigth"
        Me.lblRigth.TextAlign = ContentAlignment.MiddleCenter
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.LeftFile, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.lblRigth, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblLeft, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.RigthFile, 1, 1)
        Me.TableLayoutPanel1.Dock = DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 3.0012!))
        Me.TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 96.9988!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(822, 770)
        Me.TableLayoutPanel1.TabIndex = 4
        '
        'frmImageComparer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(822, 770)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "frmImageComparer"
        Me.Text = "frmImageComparer"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LeftFile As DMS.ucFileViewer
    Friend WithEvents RigthFile As DMS.ucFileViewer
    Friend WithEvents lblLeft As Label
    Friend WithEvents lblRigth As Label
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
End Class

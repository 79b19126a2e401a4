' A user control for one e-mail. It puts a two-column header table (captions and read-only fields)
' docked above a body panel holding the browser, the preview host and its caption. AddAttachments
' keeps mAttachments parallel to the list box, so a list index finds its Attachment. A
' double-click writes the selected attachment to a fresh temporary folder and starts it.
Imports System.IO
Imports System.Net.Mail
Imports garveLin.Net.Tools.Controls

''' <summary>
''' Shows one e-mail: the header fields, the attachments (double-click opens one) and the body,
''' as HTML in txtBody or through a preview handler in PreviewHandlerHost.
''' </summary>
Public Class ucEmail
    Inherits UserControl

    Friend WithEvents txtFrom As New TextBox With {.ReadOnly = True, .Dock = DockStyle.Fill}
    Friend WithEvents txtTo As New TextBox With {.ReadOnly = True, .Dock = DockStyle.Fill}
    Friend WithEvents txtCc As New TextBox With {.ReadOnly = True, .Dock = DockStyle.Fill}
    Friend WithEvents txtSubject As New TextBox With {.ReadOnly = True, .Dock = DockStyle.Fill}
    Friend WithEvents txtDate As New TextBox With {.ReadOnly = True, .Dock = DockStyle.Fill}
    Friend WithEvents lstAttachments As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
    Friend WithEvents txtPreviewInfo As New Label With {.Dock = DockStyle.Top, .AutoSize = False, .Height = 20, .Visible = False, .Text = "Vorschau der Nachricht"}
    Friend WithEvents txtBody As New WebBrowser With {.Dock = DockStyle.Fill, .AllowWebBrowserDrop = False}
    Friend WithEvents PreviewHandlerHost As New PreviewHandlerHost With {.Dock = DockStyle.Fill, .Visible = False}

    ''' <summary>
    ''' Index i here matches item i of lstAttachments, as long as items enter only through
    ''' AddAttachments.
    ''' </summary>
    Private ReadOnly mAttachments As New List(Of Attachment)

    Public Sub New()
        ' With two columns the table fills row by row: each caption goes into the auto-sized
        ' column, and its field fills the remaining width.
        Dim tblHeader As New TableLayoutPanel With {.Dock = DockStyle.Top, .ColumnCount = 2, .AutoSize = True}
        tblHeader.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        tblHeader.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        For Each oField In {Tuple.Create("Von:", CType(txtFrom, Control)), Tuple.Create("An:", CType(txtTo, Control)),
                            Tuple.Create("Cc:", CType(txtCc, Control)), Tuple.Create("Betreff:", CType(txtSubject, Control)),
                            Tuple.Create("Datum:", CType(txtDate, Control)), Tuple.Create("Anlagen:", CType(lstAttachments, Control))}
            tblHeader.Controls.Add(New Label With {.Text = oField.Item1, .AutoSize = True, .Anchor = AnchorStyles.Left})
            tblHeader.Controls.Add(oField.Item2)
        Next
        ' IntegralHeight is off, so the list keeps exactly 40 pixels instead of snapping to whole
        ' items.
        lstAttachments.Height = 40
        Dim pnlBody As New Panel With {.Dock = DockStyle.Fill}
        pnlBody.Controls.Add(txtBody)
        pnlBody.Controls.Add(PreviewHandlerHost)
        pnlBody.Controls.Add(txtPreviewInfo)
        ' WinForms docks the last-added control first, so the Top header takes its edge before the
        ' Fill panel takes the rest.
        Controls.Add(pnlBody)
        Controls.Add(tblHeader)
    End Sub

    Public Sub AddAttachments(oAttachments As List(Of Attachment))
        For Each oAttachment In oAttachments
            mAttachments.Add(oAttachment)
            lstAttachments.Items.Add(oAttachment.Name)
        Next
    End Sub

    ''' <summary>
    ''' Saves the attachment into a temporary folder and opens it with its associated program.
    ''' </summary>
    Private Sub lstAttachments_DoubleClick(sender As Object, e As EventArgs) Handles lstAttachments.DoubleClick
        ' SelectedIndex is -1 when the double-click lands where no item is selected.
        If lstAttachments.SelectedIndex < 0 Then Return
        Dim oAttachment = mAttachments(lstAttachments.SelectedIndex)
        ' A random subfolder per open lets two attachments with the same name coexist. GetFileName
        ' drops any folder parts from the name.
        Dim strDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(strDir)
        Dim strFile As String = Path.Combine(strDir, Path.GetFileName(oAttachment.Name))
        ' Rewinds the stream, so an attachment already read, or opened a second time, is copied
        ' from its start.
        oAttachment.ContentStream.Position = 0
        Using fs As New FileStream(strFile, FileMode.Create)
            oAttachment.ContentStream.CopyTo(fs)
        End Using
        Process.Start(strFile)
    End Sub

End Class

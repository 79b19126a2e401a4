' Shows an e-mail in a ucEmail control placed in a host panel. Init must run first because it
' creates the control that every Load fills. The byte-array and file-name overloads wrap their
' input in a stream and call the overridable stream Load through Me, so a subclass overriding it
' also receives those calls. The stream Load parses MIME data, copies sender, recipients, subject
' and date into the header boxes, lists the attachment parts and shows the HTML part as the body.
' Close detaches and disposes the control.
Imports System.IO
Imports System.Windows.Forms
Imports garveLin.Net.Tools
Imports System.Net.Mail
Imports garveLin.Net.Tools.Controls.PreviewHandlerHost

Public Class clEMLViewer
    Implements IFileViewer
    Private mEmail As New clMimeDocument
    Protected MailViewer As ucEmail

    Public Event Zoomchanged As IFileViewer.ZoomchangedEventHandler Implements IFileViewer.Zoomchanged

    Public Sub Close() Implements IFileViewer.Close
        If MailViewer IsNot Nothing Then
            ' Clearing Parent first removes the control from the panel's Controls before it is
            ' disposed.
            MailViewer.Parent = Nothing
            MailViewer.Dispose()
            MailViewer = Nothing
        End If
    End Sub

    Public Property CurrentPage As Integer Implements IFileViewer.CurrentPage
        Get

        End Get
        Set(value As Integer)

        End Set
    End Property

    Public Property CurrentZoom As Integer Implements IFileViewer.CurrentZoom
        Get

        End Get
        Set(value As Integer)

        End Set
    End Property

    Private _FileName As String
    Private _NumberOfPages As Integer

    Public Property FileName As String Implements IFileViewer.FileName
        Get
            Return _FileName
        End Get
        Set(value As String)
            _FileName = value
        End Set
    End Property

    Public Sub GoToPage(pageNumber As Integer) Implements IFileViewer.GoToPage

    End Sub

    Public Sub Init(display As Panel) Implements IFileViewer.Init
        MailViewer = New ucEmail
        MailViewer.Parent = display
        MailViewer.Dock = DockStyle.Fill
    End Sub


    Public Overridable Overloads Sub Load(Data As Stream)
        ' A fresh document is created for each load, so nothing parsed from an earlier message
        ' carries over.
        mEmail = New clMimeDocument
        mEmail.LoadMHT(Data)

        Dim strFrom As String = mEmail.MailFrom
        Dim strTo As String = mEmail.MailTo
        Dim strCc As String = mEmail.MailCC
        Dim strSubject As String = mEmail.MailSubject

        MailViewer.txtFrom.Text = strFrom
        MailViewer.txtTo.Text = strTo
        MailViewer.txtCc.Text = strCc
        MailViewer.txtSubject.Text = strSubject
        MailViewer.txtDate.Text = mEmail.Date.ToString

        Dim oAttachmentList As New List(Of Attachment)

        For iCnt = 0 To mEmail.PartCount - 1
            Dim oPart = mEmail.GetPart(iCnt)
            ' Only parts of type Attachment are collected here, and every other part is skipped.
            If TypeOf (oPart) Is Attachment Then
                oAttachmentList.Add(oPart)
            End If
        Next
        MailViewer.AddAttachments(oAttachmentList)

        MailViewer.txtBody.DocumentText = mEmail.GetHtmlPart

    End Sub
    Public Overloads Sub Load(Data() As Byte) Implements IFileViewer.Load
        Me.Load(New MemoryStream(Data))
    End Sub

    Public Overloads Sub Load(strFileName As String) Implements IFileViewer.Load
        ' The share flags let other processes keep writing to or deleting the file while it is
        ' open here.
        Me.Load(New FileStream(strFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
    End Sub

    Public Property NumberOfPages As Integer Implements IFileViewer.NumberOfPages
        Get
            Return _NumberOfPages
        End Get
        Set(value As Integer)
            _NumberOfPages = value
        End Set
    End Property

    Public Sub Print() Implements IFileViewer.Print

    End Sub

    Public Sub RotateLeft() Implements IFileViewer.RotateLeft

    End Sub

    Public Sub RotateRight() Implements IFileViewer.RotateRight

    End Sub
End Class

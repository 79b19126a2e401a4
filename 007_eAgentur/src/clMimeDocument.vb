''' <summary>
''' Wraps a mail message given as MHT text: the constructor parses it through the inherited ParseMHT
''' and keeps the raw text and a caller-chosen index. The header-based properties read the inherited
''' Headers for sender address, importance and message id, and Body returns the HTML part. MsgId
''' supplies the name stem that ExportAttachments and ExportEML use for files written into a given
''' directory. Index keeps names apart for mails that have no message id.
''' </summary>
Public Class clMimeDocument
    Inherits garveLin.DMS.clMimeDocument

    Public Property Index As Integer
    Public Property MessageText As String

    Public Sub New()
    End Sub

    Public Sub New(ByVal msgText As String, Optional ByVal nMail As Integer = 0)
        Me.ParseMHT(msgText)
        Me.MessageText = msgText
        Me.Index = nMail
    End Sub

    Public ReadOnly Property From As String
        Get
            Dim strFrom As String = ""
            Me.Headers.TryGetValue("From", strFrom)
            If Not String.IsNullOrEmpty(strFrom) Then
                Try
                    ' The alternatives are tried left to right; for example, "Display Name
                    ' <local@domain>" gives "local@domain". Otherwise one of the two @-based
                    ' alternatives applies. Without a match the group value is empty, so the
                    ' property returns an empty string.
                    strFrom = New System.Text.RegularExpressions.Regex("(.*<(?<mail>.*?)>|.* (?<mail>.*?@.*?\..*?)|(?<mail>.*?@.*?\..*?))").Match(strFrom).Groups("mail").Value
                Catch ex As Exception
                    SilentlyIgnoreException(ex)
                End Try
            End If
            Return strFrom
        End Get
    End Property

    Public ReadOnly Property Body As String
        Get
            'es kann auch noch Applikation/Octet_stream pdfs oder word attachments geben!
            Return Me.GetHtmlPart()
        End Get
    End Property

    Public ReadOnly Property Importance As enMailImportance
        Get
            Dim strImportance As String = "normal"
            Me.Headers.TryGetValue("Importance", strImportance)
            ' Compared case-insensitively after MakeText; any value other than low or high yields
            ' enNormal.
            Dim strRH As String = MakeText(strImportance).ToLower()
            If strRH = "low" Then
                Return enMailImportance.enLow
            ElseIf strRH = "high" Then
                Return enMailImportance.enHigh
            Else
                Return enMailImportance.enNormal
            End If
        End Get
    End Property

    Public Enum enMailImportance
        enLow
        enNormal
        enHigh
    End Enum

    ''' <summary>
    ''' Diese Methode nimmt Anhaenge im Text und versucht diese zu speichern .. Geht davon aus, dass es jeweis multipart/related and multipart/mixed gibt bzw eine 
    ''' mögliche hierarchie . Dh bilder, eingebunden im htmltext werden lokal abgespeichert
    ''' </summary>
    Public Function ExportAttachments(ByVal strDir As String) As List(Of String)
        Dim lsPdfs As New List(Of String)
        For i As Integer = 0 To Me.PartCount - 1 'part 0 = multipart/mixed !!
            Dim xpart As System.Net.Mail.AttachmentBase = Me.GetPart(i)
            ' A nested multipart/alternative part only shows a blocking message box, after which
            ' the same part is still checked below.
            If xpart.ContentType.MediaType = "multipart/alternative" Then
                System.Windows.Forms.MessageBox.Show(_T("part with nested multipart alt", Nothing))
            End If
            Dim xAtt As System.Net.Mail.Attachment = TryCast(xpart, System.Net.Mail.Attachment)
            ' image/pdf is caught here before the generic image branch. Octet-stream parts count
            ' as PDF only when they are attachments whose name ends in .pdf, ignoring case.
            If xpart.ContentType.MediaType = "application/pdf" OrElse xpart.ContentType.MediaType = "image/pdf" OrElse (xpart.ContentType.MediaType = "application/octet-stream" AndAlso xAtt IsNot Nothing AndAlso xAtt.Name.EndsWith(".pdf", StringComparison.CurrentCultureIgnoreCase)) Then
                ' The name follows the pattern Mail_<MsgId>_<attachment name or
                ' unknown_filename>_<Index>.pdf after FixFilename. An attachment named a.pdf
                ' therefore yields a name ending in a.pdf_<Index>.pdf.
                Dim strPdfFilename As String = strDir & IO.Path.DirectorySeparatorChar & FixFilename("Mail_" & MsgId & "_" & If(xAtt IsNot Nothing, xAtt.Name, "unknown_filename") & "_" & Me.Index.ToString() & ".pdf")
                'Write out content to file
                WriteBinaryFile(strPdfFilename, xpart.ContentStream)
                lsPdfs.Add(strPdfFilename)
            ElseIf xpart.ContentType.MediaType.StartsWith("image/") Then
                ' The extension is the media subtype, so image/png gives .png. The part index i
                ' keeps the names distinct within one mail.
                Dim strImageFilename As String = strDir & IO.Path.DirectorySeparatorChar & FixFilename("Mail_" & MsgId & "_" & i.ToString() & "." & xpart.ContentType.MediaType.Split("/"c)(1))
                WriteBinaryFile(strImageFilename, xpart.ContentStream)
                ' Images go into the same list, so the result holds every written file, not only
                ' PDFs.
                lsPdfs.Add(strImageFilename)


            End If
        Next
        Return lsPdfs
    End Function

    Public ReadOnly Property MsgId As String
        Get
            Dim str As String = ""
            Me.Headers.TryGetValue("Message-ID", str)
            ' Falls back to X-Message-ID when Message-ID is absent or empty.
            If String.IsNullOrEmpty(str) Then
                Me.Headers.TryGetValue("X-Message-ID", str)
            End If
            If IsNotEmpty(str) Then
                Return str.Replace("<", "").Replace(">", "")
            Else
                ' With no id, the stem is built from the current time to the second plus Index. It
                ' is recomputed on every read, so calls made in different seconds can get
                ' different stems.
                Return Now.ToString("yyyyMMddHHmmss") & "_" & Me.Index.ToString()
            End If
        End Get
    End Property

    Public Function ExportEML(ByVal strDir As String) As String
        Dim strEml As String = strDir & IO.Path.DirectorySeparatorChar & FixFilename("Mail_" & MsgId & ".eml")
        ' Writes the raw MHT text kept by the constructor to Mail_<MsgId>.eml inside strDir.
        IO.File.WriteAllText(strEml, Me.MessageText)
        Return strEml
    End Function


End Class

' Shows Outlook message data in the inherited e-mail control, replacing the MIME parsing of the
' stream Load. Because the base byte-array and file-name overloads call the overridable stream
' Load, they end up here too. The RTF body is shown through a preview handler host instead of the
' HTML text box. Headers and attachments fill the same fields as for MIME mail.
Imports OutlookStorage
Imports System.IO
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports Encoding = System.Text.Encoding
Imports garveLin.Net.Tools.Controls
Imports garveLin.Net.Tools.Controls.PreviewHandlerHost

Public Class clMSGViewer
    Inherits clEMLViewer
    Private mOutlookMessage As OutlookStorage.Message

    Public Overrides Overloads Sub Load(Data As Stream)
        Try
            MailViewer.txtPreviewInfo.Visible = True
            MailViewer.PreviewHandlerHost.Visible = True
            MailViewer.txtBody.Visible = False
            mOutlookMessage = New OutlookStorage.Message(Data)

            MailViewer.txtFrom.Text = mOutlookMessage.FromEmail & " <" & mOutlookMessage.From & "> "
            Dim strTo As String = ""
            Dim strCc As String = ""

            For Each e In mOutlookMessage.Recipients
                ' Each recipient goes into the To or Cc text as "email <display name> ", with a
                ' trailing space as separator. Other recipient types are dropped.
                If e.Type = RecipientType.TO Then
                    strTo &= e.Email & " <" & e.DisplayName & "> "
                End If
                If e.Type = RecipientType.CC Then
                    strCc &= e.Email & " <" & e.DisplayName & "> "
                End If
            Next

            MailViewer.txtTo.Text = strTo
            MailViewer.txtCc.Text = strCc
            MailViewer.txtSubject.Text = mOutlookMessage.Subject

            ' The property text is split into lines and scanned for the first line that starts
            ' with "Date: ".
            For Each e As String In mOutlookMessage.GetMapiPropertyString("007D").Split({vbCr, vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                If e.StartsWith("Date: ") Then
                    Try
                        ' A trailing parenthesised comment after the zone offset is stripped
                        ' before parsing. A value that still fails to parse leaves the date box as
                        ' it was, and only the first Date line is tried.
                        Dim d As Date = DateTime.ParseExact(Regex.Replace(e.Substring("Date: ".Length), "\s+\([^)]+\)$", ""), "ddd, d MMM yyyy HH:mm:ss zzz", Globalization.CultureInfo.InvariantCulture)
                        MailViewer.txtDate.Text = d.ToString
                    Catch ex As Exception

                    End Try
                    Exit For
                End If
            Next

            Dim oAttachmentList As New List(Of Attachment)
            For Each Item In mOutlookMessage.Attachments
                ' Each attachment's bytes are wrapped in a MemoryStream so they can be listed as
                ' an Attachment under their file name.
                Dim oAttach As New Attachment(New MemoryStream(Item.Data), Item.Filename)
                oAttachmentList.Add(oAttach)
            Next
            MailViewer.AddAttachments(oAttachmentList)

            Dim handlerGuid = GetPreviewHandlerGUIDForSuffix(".rtf")
            GetPreviewHandlerGUIDForSuffix(".docx")
            MailViewer.PreviewHandlerHost.Open(New MemoryStream(Encoding.Default.GetBytes(mOutlookMessage.BodyRTF), writable:=False), handlerGuid)


        Catch ex As Exception

        End Try
    End Sub


End Class

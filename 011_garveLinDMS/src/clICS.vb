''' <summary>
''' Produces iCalendar text for a single event and wraps it as a mail attachment. CreateICSContents
''' assembles one VCALENDAR with one VEVENT, using formatIcsDate for UTC timestamps and
''' formatIcsText to escape line breaks in free text. CreateIcsAttachment encodes that text as UTF-8
''' in a memory stream and returns an inline attachment whose file name comes from the subject.
''' </summary>
Public Class clICS
    Public Sub New()

    End Sub

    Public Shared Function formatIcsDate(datum As DateTime) As String
        ' After conversion to UTC, the "s" pattern gives yyyy-MM-ddTHH:mm:ss; stripping dashes and
        ' colons and appending Z yields the compact UTC form, e.g. yyyyMMddTHHmmssZ.
        Return datum.ToUniversalTime.ToString("s").Replace("-", "").Replace(":", "") & "Z"
    End Function

    Public Shared Function formatIcsText(text As String) As String
        ' CRLF is replaced before bare LF so a Windows line break becomes one literal backslash-n
        ' rather than leaving a stray CR.
        Return text.Replace(vbNewLine, "\n").Replace(vbLf, "\n")
    End Function

    Public Function CreateIcsAttachment(beginn As DateTime, ende As DateTime, subject As String, text As String, location As String) As System.Net.Mail.Attachment
        Dim ct As New System.Net.Mime.ContentType("text/calendar;")
        ct.Parameters.Add("charset", "utf-8")
        ct.Parameters.Add("method", "REQUEST")

        ' The attachment is sent with this application/ics type, whose name parameter is the
        ' subject plus ".ics".
        ct = New System.Net.Mime.ContentType("application/ics;")
        ct.Parameters.Add("charset", "utf-8")
        ct.Parameters.Add("name", subject & ".ics")

        Dim strICS As String = CreateICSContents(beginn, ende, subject, text, location)

        ' The UTF-8 bytes live in a memory stream that the attachment reads when the mail is sent.
        Dim attach = New System.Net.Mail.Attachment(New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(strICS)), ct)
        attach.ContentDisposition.DispositionType = "inline"
        attach.ContentDisposition.FileName = subject & ".ics"

        Return attach
    End Function
    Public Shared Function CreateICSContents(beginn As DateTime, ende As DateTime, subject As String, text As String, location As String, Optional organizer As String = Nothing) As String
        Dim strICS As String = "BEGIN:VCALENDAR" & vbCrLf
        strICS &= "VERSION:2.0" & vbCrLf
        strICS &= "CALSCALE:GREGORIAN" & vbCrLf
        strICS &= "METHOD:PUBLISH" & vbCrLf
        strICS &= "BEGIN:VEVENT" & vbCrLf
        strICS &= "DTSTART:" & formatIcsDate(beginn) & vbCrLf
        strICS &= "DTEND:" & formatIcsDate(ende) & vbCrLf
        ' DTSTAMP, CREATED and LAST-MODIFIED each take Now separately, so they can differ
        ' slightly.
        strICS &= "DTSTAMP:" & formatIcsDate(Now) & vbCrLf
        strICS &= "CREATED:" & formatIcsDate(Now) & vbCrLf
        strICS &= "DESCRIPTION:" & formatIcsText(text) & vbCrLf

        ' The ORGANIZER line is written only when an organizer is passed; the default Nothing
        ' omits it.
        If organizer IsNot Nothing Then
            strICS &= "ORGANIZER;CN = """ & organizer & """" & vbCrLf
        End If
        strICS &= "LAST-MODIFIED:" & formatIcsDate(Now) & vbCrLf
        strICS &= "STATUS:CONFIRMED" & vbCrLf
        strICS &= "LOCATION:" & formatIcsText(location) & vbCrLf
        strICS &= "SEQUENCE:0" & vbCrLf
        strICS &= "STATUS:CONFIRMED" & vbCrLf
        strICS &= "SUMMARY:" & formatIcsText(subject) & vbCrLf
        strICS &= "TRANSP:OPAQUE" & vbCrLf
        strICS &= "CATEGORIES:" & vbCrLf
        strICS &= "END:VEVENT" & vbCrLf
        strICS &= "END:VCALENDAR" & vbCrLf

        Return strICS
    End Function
End Class

Imports System.Net.Mail
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json

''' <summary> Erweiterungen für System.Net.Mail.MailMessage. </summary>
Public Module mdMailMessageExtensions

    ''' <summary>
    ''' Die Empfänger der Nachricht als JSON ({"To":[...],"CC":[...]}, mit "BCC", wenn bWithBcc), je
    ''' Adresse Name und Adresse. HTML-Zeichen werden maskiert, so dass der Text in XML stehen kann.
    ''' </summary>
    <Extension()>
    Public Function GetRecipientInfoJson(ByVal oMessage As MailMessage, ByVal bWithBcc As Boolean) As String
        Dim ToList = Function(colAddresses As MailAddressCollection) colAddresses.Select(Function(a) New With {.Name = a.DisplayName, .Address = a.Address}).ToArray()
        Dim dictRecipients As New Dictionary(Of String, Object) From {{"To", ToList(oMessage.To)}, {"CC", ToList(oMessage.CC)}}
        If bWithBcc Then dictRecipients("BCC") = ToList(oMessage.Bcc)
        Return JsonConvert.SerializeObject(dictRecipients, New JsonSerializerSettings With {.StringEscapeHandling = StringEscapeHandling.EscapeHtml})
    End Function

End Module

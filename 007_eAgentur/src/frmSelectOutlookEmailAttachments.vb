''' <summary>
''' Auswahl, was von einer Outlook-E-Mail archiviert wird: die gesamte E-Mail und/oder einzelne
''' Anhänge. Der erste Eintrag der Ergebnisliste wird zur Hauptdatei.
''' </summary>
Public Class frmSelectOutlookEmailAttachments
    Inherits frmManagedForm

    ''' <summary>Ein speicherbarer Teil der E-Mail: die E-Mail selbst oder ein Anhang.</summary>
    Public Class Entry
        ''' <summary>clEmailMessage oder System.Net.Mail.Attachment</summary>
        Public Property Item As Object
        Public Property Name As String
        Public Property FileName As String

        ''' <summary>Speichert den Teil unter strFileName im Archiv; der Pfad kann angepasst zurückkommen.</summary>
        Public Sub Save(ByRef strFileName As String)
            If TypeOf Item Is mdEMail.clEmailMessage Then
                DirectCast(Item, mdEMail.clEmailMessage).Save(strFileName)
            Else
                Using oStream = DirectCast(Item, System.Net.Mail.Attachment).ContentStream, oBuffer As New IO.MemoryStream
                    oStream.Position = 0
                    oStream.CopyTo(oBuffer)
                    strFileName = clArchiveStorage.WriteAllBytes(strFileName, oBuffer.ToArray())
                End Using
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Sub New(oMessage As mdEMail.clEmailMessage)
        MyBase.New()
        InitializeComponent()
        lstEntries.Items.Add(New Entry With {.Item = oMessage, .Name = _T("Gesamte E-Mail"), .FileName = ".msg"}, True)
        For Each oAttachment In oMessage.Attachments
            lstEntries.Items.Add(New Entry With {.Item = oAttachment, .Name = oAttachment.Name, .FileName = oAttachment.ContentDisposition.FileName}, False)
        Next
        TranslateControl(Me)
    End Sub

    ''' <summary>Die angehakten Einträge in der angezeigten Reihenfolge.</summary>
    Public Function GetResultList() As List(Of Entry)
        Return lstEntries.CheckedItems.Cast(Of Entry)().ToList()
    End Function

End Class

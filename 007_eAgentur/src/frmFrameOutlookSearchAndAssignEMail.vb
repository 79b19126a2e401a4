''' <summary>
''' Archiviert eine Outlook-E-Mail (Fernsteuerbefehl ArchiveOutlookEMail): die E-Mail wird über
''' ihre Outlook-ID geholt, der Benutzer wählt Teile und Zieldatensatz, dann wird sie als Datei(en)
''' am Ziel gespeichert.
''' </summary>
Public Class frmFrameOutlookSearchAndAssignEMail
    Inherits Form

    Private ReadOnly mstrEntryID As String
    Private ReadOnly mbIncoming As Boolean

    ''' <summary>
    ''' The form stays invisible (opacity 0, not in the taskbar); it only serves as owner for the
    ''' search dialog and error messages.
    ''' </summary>
    Public Sub New(strEntryID As String, bIncoming As Boolean)
        mstrEntryID = strEntryID
        mbIncoming = bIncoming
        Me.Text = _T("E-Mail archivieren")
        Me.ShowInTaskbar = False
        Me.Opacity = 0
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' The work runs in OnShown so the form exists as an owner; Finally closes it on every
        ' path, and Using disposes the data block first.
        Try
            Using oDataBlock = clDataEngine.GetNewDataBlock("frmFrameOutlookSearchAndAssignEMail")
                AssignEMail(oDataBlock)
            End Using
        Catch ex As Exception
            ShowError(ex)
        Finally
            Close()
        End Try
    End Sub

    Private Sub AssignEMail(oDataBlock As clDataBlock)
        Dim oMessage As mdEMail.clEmailMessage
        ' The Outlook helper is disposed right after the mail is fetched; if Init fails, nothing
        ' is archived.
        Using oOutlook As New mdEMail.clEmailMessage.clOutlookAppHelper()
            If Not oOutlook.Init() Then Return
            oMessage = oOutlook.GetEMailByID(mstrEntryID, False)
        End Using
        If oMessage Is Nothing Then Return

        ' Only address, customer and contract records can be picked; a cancelled or empty choice
        ' ends without saving.
        Dim ridTarget = frmSearch.SearchItem(Me, oDataBlock, {xtbl.AD.TableID, xtbl.KU.TableID, xtbl.VT.TableID}, _TF("Ziel für E-Mail ""{0}"" auswählen", oMessage.Subject))
        If ridTarget Is Nothing OrElse ridTarget.IsEmpty() Then Return

        ' The Inbound field of the saved file rows is set from the direction passed to the
        ' constructor.
        oMessage.SaveFileWithSubFiles(oDataBlock, ridTarget, New List(Of clRowData.clFieldData) From {New clRowData.clFieldData(xtbl.FI.Inbound, mbIncoming)})
    End Sub
End Class

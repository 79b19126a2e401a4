''' <summary>
''' Zusatzeinstellungen eines Berichts für den SFTP-Druckdienstleister: Anlagen, Papier, Kuvert und
''' Versanddatum. Result ist die Einstellung im Format "Schlüssel:Wert;...", wie sie
''' OnAdditionalPrintDataFromSpoolEntry liest.
''' </summary>
Friend Class frmBerichtEBriefBCMiscSettings

    ''' <summary>
    ''' Stays Nothing unless OK is pressed. An empty string means that every option is left at the
    ''' provider's default.
    ''' </summary>
    Public Result As String

    Public Sub New(oHelper As clEBriefSftpMitWeisszeileCommonBase.clSftpMitWeisszeileDruckereiHelperImpl, strConfigIn As String)

        InitializeComponent()
        Icon = mimevel.res.Instances.Icon("ebrief")

        ' Parses strConfigIn such as "Paper:P1;Envelope:E2". Each entry splits at its first colon.
        ' Entries with no colon, or with a colon at position 0, are skipped. A repeated key keeps
        ' its last value.
        Dim colValues As New Dictionary(Of String, String)
        For Each strEntry In MakeText(strConfigIn).Split(";"c)
            Dim nPos = strEntry.IndexOf(":"c)
            If nPos > 0 Then colValues(strEntry.Substring(0, nPos)) = strEntry.Substring(nPos + 1)
        Next
        Dim strValue As String = Nothing

        ' AttachmentIDs holds comma-separated keys, and an attachment is checked when its key is
        ' in that list.
        Dim lstAttachments = If(colValues.TryGetValue("AttachmentIDs", strValue), strValue.Split(","c).ToList(), New List(Of String))
        For Each oAttachment In oHelper.GetAvailableAttachments()
            lstAttachment.Items.Add(New KeyValuePair(Of String, String)(oAttachment.Key, oAttachment.Value), lstAttachments.Contains(oAttachment.Key))
        Next
        FillCombo(cboPaper, oHelper.GetAvailablePapers(), If(colValues.TryGetValue("Paper", strValue), strValue, ""))
        FillCombo(cboEnvelope, oHelper.GetAvailableEnvelopes(), If(colValues.TryGetValue("Envelope", strValue), strValue, ""))
        ' The PublishDate key alone switches the date on. Its value is then read with MakeDate.
        dtpPublishDate.Checked = colValues.TryGetValue("PublishDate", strValue)
        If dtpPublishDate.Checked Then dtpPublishDate.Value = MakeDate(strValue)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)

        mdLocalizer.TranslateControl(Me)
    End Sub

    ''' <summary>
    ''' The first entry is empty: the provider's default.
    ''' </summary>
    Private Shared Sub FillCombo(cbo As ComboBox, colItems As Dictionary(Of String, String), strSelected As String)
        ' The empty key stands for the provider's default, and btnOK_Click leaves that choice out
        ' of Result.
        Dim lstItems As New List(Of KeyValuePair(Of String, String)) From {New KeyValuePair(Of String, String)("", "")}
        lstItems.AddRange(colItems)
        cbo.DisplayMember = "Value"
        cbo.ValueMember = "Key"
        cbo.DataSource = lstItems
        cbo.SelectedValue = strSelected
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim lstEntries As New List(Of String)
        ' Writes entries in the same Key:Value;... format that the constructor parses and leaves
        ' out every option still at its default.
        Dim strAttachments = String.Join(",", lstAttachment.CheckedItems.Cast(Of KeyValuePair(Of String, String))().Select(Function(x) x.Key))
        If strAttachments <> "" Then lstEntries.Add("AttachmentIDs:" & strAttachments)
        If MakeText(cboPaper.SelectedValue) <> "" Then lstEntries.Add("Paper:" & MakeText(cboPaper.SelectedValue))
        If MakeText(cboEnvelope.SelectedValue) <> "" Then lstEntries.Add("Envelope:" & MakeText(cboEnvelope.SelectedValue))
        If dtpPublishDate.Checked Then lstEntries.Add("PublishDate:" & dtpPublishDate.Value.ToString("yyyy-MM-dd"))
        Result = String.Join(";", lstEntries)
        Me.Close()
    End Sub
End Class

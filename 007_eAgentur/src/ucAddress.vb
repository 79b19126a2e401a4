''' <summary>
''' An address of the address table (B0) in one field box per main field, each tagged with its
''' field, so the data block fills and gathers them like the fields of any form. AddressID loads
''' the address into the block's B0 row and the boxes; Save writes the boxes back and saves the row,
''' drawing a key for a new one. AddAddress asks for a new address in a dialog.
''' </summary>
Public Class ucAddress
    Inherits ucManagedControl

    Private Shared ReadOnly garrFields As String() = {xtbl.AD.Anrede, xtbl.AD.Titel, xtbl.AD.Vorname, xtbl.AD.Nachname,
        xtbl.AD.Firma, xtbl.AD.CO, xtbl.AD.Strasse, xtbl.AD.PLZ, xtbl.AD.Wohnort, xtbl.AD.Land, xtbl.AD.Tel1, xtbl.AD.EMail1}

    Private moRow As clRowData

    Public Sub New()
        MyBase.New()
        BuildFields()
    End Sub

    Public Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock)
        BuildFields()
    End Sub

    Private Sub BuildFields()
        Dim tblFields As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoScroll = True}
        tblFields.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        tblFields.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        For Each strFieldID In garrFields
            tblFields.Controls.Add(New Label With {.Text = If(InDesignMode, strFieldID, _T(FieldMap(strFieldID).FriendlyName)), .AutoSize = True, .Anchor = AnchorStyles.Left})
            tblFields.Controls.Add(New ucCustomFormTextBox With {.Name = "txt" & strFieldID, .Tag = "get," & strFieldID & "|set," & strFieldID, .Dock = DockStyle.Fill})
        Next
        Controls.Add(tblFields)
        Size = New Size(320, garrFields.Length * 26)
        Initialized = True
    End Sub

    ''' <summary> Key of the shown address; an empty key shows no address. </summary>
    Public Property AddressID As String
        Get
            Return If(moRow Is Nothing, "", moRow.Key)
        End Get
        Set(value As String)
            moRow = If(IsEmpty(value), Nothing, DataBlock.GetRow(New clRowIdentifier(value, xtbl.AD.Table)))
            If moRow IsNot Nothing Then DataBlock.FillControls(Controls, clDataBlock.enFillMode.enFillFieldsAndLists, moRow.Identifier)
        End Set
    End Property

    Public Overloads Sub [Save](Optional bIgnoreCurrentDataBlockData As Boolean = False, Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        If moRow Is Nothing Then Exit Sub
        moRow.SetFieldData(clDataBlock.GatherControlDataForUpdate(Controls, DataBlock, bIgnoreCurrentDataBlockData, oSaveSession).
                           Where(Function(o) o.FieldID.StartsWith(xtbl.AD.TableID)))
        If IsEmpty(moRow.Key) Then moRow.Key = xtbl.AD.Table.GetCounterValue(DataBlock)
        moRow.Save(DataBlock, oSaveSession)
    End Sub

    ''' <summary>
    ''' Opens a dialog for a new address of kind nArt in a block of its own and saves it on OK. The
    ''' row is returned either way; after Cancel its key is empty.
    ''' </summary>
    Public Shared Function AddAddress(oDataBlock As clDataBlock, nArt As clAddress.enAddressArt, oParent As Form) As clRowData
        Dim oBlock As clDataBlock = oDataBlock.GetDataEngine.GetNewDataBlock("ucAddress.AddAddress")
        Dim oRow As clRowData = clAddress.GetNewAddressRow(oBlock, nArt, False)
        oBlock.Rows(xtbl.AD.Table) = oRow
        Using frm As New Form With {.Text = _T("Neue Adresse"), .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent,
                                    .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False}
            Dim ctlAddress As New ucAddress(oBlock) With {.Dock = DockStyle.Fill, .moRow = oRow}
            Dim btnOK As New Button With {.Text = _T("OK"), .DialogResult = DialogResult.OK}
            Dim btnCancel As New Button With {.Text = _T("Abbrechen"), .DialogResult = DialogResult.Cancel}
            Dim pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .AutoSize = True}
            pnlButtons.Controls.AddRange({btnCancel, btnOK})
            frm.Controls.Add(ctlAddress)
            frm.Controls.Add(pnlButtons)
            frm.AcceptButton = btnOK
            frm.CancelButton = btnCancel
            frm.ClientSize = New Size(ctlAddress.Width, ctlAddress.Height + 40)
            If frm.ShowDialog(oParent) = DialogResult.OK Then ctlAddress.Save()
        End Using
        Return oRow
    End Function

End Class

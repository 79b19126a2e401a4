''' <summary>
''' Fragt die Nummer (den Schlüssel) eines neuen Datensatzes ab, und bei Tabellen, die einem Produkt
''' oder Mandanten gehören, den Eigentümer. Gibt es die Nummer schon, kann der vorhandene Datensatz
''' geöffnet werden (Ergebnis Retry).
''' </summary>
Public Class frmNewRecord

    Private moTable As mdFieldmap.TableMap.Entry
    Private moRow As clRowData

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock, False)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        Me.Initialized = True
    End Sub

    ''' <summary>Die eingegebene Nummer.</summary>
    Public ReadOnly Property Key As String
        Get
            Return txtKey.Text.Trim
        End Get
    End Property

    ''' <summary>Vorbelegung des neuen Datensatzes: Tabelle und gewählter Eigentümer.</summary>
    Public ReadOnly Property Row As clRowData
        Get
            Return moRow
        End Get
    End Property

    ''' <summary>
    ''' Zeigt den Dialog; Ok mit neuer Nummer, Retry für eine vorhandene Nummer, die geöffnet werden
    ''' soll, sonst Cancel.
    ''' </summary>
    Public Function ShowInputBox(strMessage As String, strTableID As String) As MsgBoxResult
        moTable = TableMap(strTableID)
        SetTitle(_TF("Neuer Datensatz: {0}", moTable.FriendlyName))
        lblMessage.Text = If(IsNotEmpty(strMessage), strMessage, _T("Bitte geben Sie die neue Nummer ein:"))
        txtKey.Text = GetDefaultKey(DataBlock, strTableID)

        Select Case moTable.OwnerType
            Case mdFieldmap.enOwnerType.enOwnerProdukt
                lblOwner.Text = _T("Produkt:")
                DataBlock.FillControlList(cboOwner, New clTagHandler("list,21"), Nothing)
            Case mdFieldmap.enOwnerType.enOwnerMandator
                lblOwner.Text = _T("Mandant:")
                DataBlock.FillControlList(cboOwner, New clTagHandler("list,H0"), Nothing)
            Case Else
                lblOwner.Visible = False
                cboOwner.Visible = False
        End Select

        Select Case ShowDialog(GetRunningMainForm())
            Case DialogResult.OK
                moRow = New clRowData(moTable)
                moRow.Owner = If(cboOwner.Visible, cboOwner.SelectedKey, moTable.DefaultOwner)
                Return MsgBoxResult.Ok
            Case DialogResult.Retry
                Return MsgBoxResult.Retry
            Case Else
                Return MsgBoxResult.Cancel
        End Select
    End Function

    ''' <summary>
    ''' Übernimmt nach dem Anlegen Daten aus einem CRM-Import in den neuen Datensatz. Dieser Dialog
    ''' bietet keinen Import an, es wird also nichts übernommen.
    ''' </summary>
    Public Function CommitImportFromCRM(oDataBlock As clDataBlock, oRowID As clRowIdentifier) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Vorschlag für die Nummer eines neuen Datensatzes: die höchste numerische Nummer der Tabelle
    ''' plus eins, mit strCategory als Präfix; leer bei Tabellen ohne numerische Nummern.
    ''' </summary>
    Public Shared Function GetDefaultKey(oDataBlock As clDataBlock, strTableID As String, Optional strCategory As String = "") As String
        Dim oKeyField = TableMap(strTableID).KeyField
        Dim strWhere As String = If(IsNotEmpty(strCategory), oKeyField.FieldID & ",~" & strCategory & "%", "")
        Dim strMax As String = MakeText(oDataBlock.GetDom(oKeyField.FieldID, enDOMFunction.DOMMax, strWhere))
        If IsNotEmpty(strCategory) AndAlso strMax.StartsWith(strCategory) Then strMax = strMax.Substring(strCategory.Length)
        Dim nMax As Long
        If Not Long.TryParse(strMax, nMax) Then Return If(IsNotEmpty(strCategory), strCategory, "")
        Return strCategory & (nMax + 1).ToString.PadLeft(strMax.Length, "0"c)
    End Function

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If IsEmpty(Key) Then
            ShowInfo(_T("Neuer Datensatz"), _T("Es wurde keine Nummer angegeben !"))
            Return
        End If
        If cboOwner.Visible AndAlso IsEmpty(cboOwner.SelectedKey) Then
            ShowInfo(_T("Neuer Datensatz"), lblOwner.Text & " " & _T("Bitte wählen."))
            Return
        End If
        If Not DataBlock.GetDataEngine.CheckUniqueID(Key, moTable.TableID) Then
            btnOpen.Visible = True
            ShowInfo(_T("Neuer Datensatz"), _T("Die angegebene Nummer existiert bereits !"))
            Return
        End If
        DialogResult = DialogResult.OK
    End Sub

    Private Sub txtKey_TextChanged(sender As Object, e As EventArgs) Handles txtKey.TextChanged
        btnOpen.Visible = False
    End Sub

End Class

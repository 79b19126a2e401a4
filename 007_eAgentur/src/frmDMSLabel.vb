''' <summary>
''' A dialog for choosing DMS document types for barcode labels, shown as one checkable grid row per
''' type and returned as the checked rows once the user presses OK. One RunDialog overload builds
''' its rows from the DMSTyp lookup for a single record and pre-sets them from two registry lists
''' that btnSaveSelection writes and GetDMSRegEntries reads back. The other overload builds its rows
''' from requested documents and hides the public and save buttons. Both overloads fill the shared
''' oPossibleLabels list. GetLabels filters that list, and both the OK button state and the returned
''' result come from GetLabels.
''' </summary>
Public Class frmDMSLabel
    ''' <summary>
    ''' Set by RunDialog and read only by cmdVisitObject_Click; the requested-documents overload
    ''' leaves it Nothing and disables that button.
    ''' </summary>
    Private moIdentifier As clRowIdentifier

    ''' <summary>
    ''' One grid row: the base label properties plus a Checked flag for the grid's check handling
    ''' and the record the label belongs to.
    ''' </summary>
    Public Class clPossibleLabels
        Inherits clDMSTools.clLabelProps
        Implements mdColumnStyle.ICheckableRow

        <Obsolete("Use Constructor with oTarget as clRowIdentifier instead")>
        Public Sub New(strSubject As String, bChecked As Boolean)
            MyClass.Subject = strSubject
            MyClass.Checked = bChecked
        End Sub

        ''' <summary>
        ''' Subject is the key that GetDMSRegEntries and btnSaveSelection use to match registry
        ''' entries to rows.
        ''' </summary>
        Public Sub New(strSubject As String, bChecked As Boolean, oTarget As clRowIdentifier)
            MyClass.Subject = strSubject
            MyClass.Checked = bChecked
            MyClass.Target = oTarget
        End Sub

        <mdColumnStyle.ColumnStyleAttribute("Art", "", 400, "")>
        Overrides Property Subject As String
        <mdColumnStyle.ColumnStyleAttribute("Öffentlich", "", 70, "")>
        Overrides Property WebPublic As Boolean?

        Property Checked As Boolean Implements mdColumnStyle.ICheckableRow.Checked

        <mdColumnStyle.NoColumn>
        Property Target As clRowIdentifier = Nothing
    End Class

    ''' <summary>
    ''' Shared by all methods below: filled by RunDialog, bound to GridLabels, changed by the bulk
    ''' buttons and filtered by GetLabels.
    ''' </summary>
    Private oPossibleLabels As New clBindingListView(Of clPossibleLabels)

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        ' cmdOK is taken out while TranslateControl runs, so the count text that RefreshOKButton
        ' set before the dialog loaded is not overwritten.
        Controls.Remove(cmdOK)
        TranslateControl(Me)
        Controls.Add(cmdOK)

        SetTitle(_T("DMS Dokumente registrieren"))
    End Sub

    ''' <summary>
    ''' Returns an empty list on cancel; otherwise returns each checked row with the chosen date and
    ''' the shared description.
    ''' </summary>
    Function RunDialog(oID As clRowIdentifier, dDate As Date) As List(Of clDMSTools.clLabelProps)
        DataBlock.FillControls(Controls, clDataBlock.enFillMode.enFillLists, oID)

        cmdVisitObject.Text = DataBlock.GetRecordCaption(oID)
        picIcon.Image = IconStore.GetImage(oID.Table.Icon, 48, clIconStore.enIconState.NormalIcon)
        moIdentifier = oID
        Dim dPreregisteredDMS = GetDMSRegEntries()

        'Hier noch relevante DMS Typen anzeigen
        With clDataEngine.GetLookupList("DMSTyp", Nothing, False)
            ' The lookup's SQL is run as a query, and the first column of each result row becomes
            ' the row's Subject.
            For Each oRow As DataRow In DataBlock.GetDataEngine().GetDataTableFromQuery(.GetSQL(), True, Nothing, -1).Rows
                Dim strSubject = MakeText(oRow(0))

                Dim oNewVO As New clPossibleLabels(strSubject, False, oID)

                ' A type with no registry entry keeps Checked False and whatever WebPublic the
                ' constructor and base class leave; a type with an entry takes both flags from it.
                If dPreregisteredDMS.ContainsKey(oNewVO.Subject) Then
                    Dim oReg = dPreregisteredDMS.Item(oNewVO.Subject)
                    oNewVO.Checked = oReg.Item1
                    oNewVO.WebPublic = oReg.Item2
                End If
                oPossibleLabels.Add(oNewVO)
            Next
        End With

        GridLabels.DataSource = oPossibleLabels
        GridLabels.Columns("Checked").Width = 0
        RefreshOKButton()

        txtDescription.Text = ""
        dCreate.DateValue = dDate

        Dim lstRet As New List(Of clDMSTools.clLabelProps)
        If ShowDialogWithPos() = DialogResult.OK Then

            For Each oVO As clDMSTools.clLabelProps In GetLabels()
                ' DateValue is nullable, so an empty date field falls back to today.
                oVO.StartDate = If(dCreate.DateValue, Date.Today)
                oVO.Description = txtDescription.Text
                lstRet.Add(oVO)
            Next
        End If
        Return lstRet
    End Function

    ''' <summary>
    ''' Registry presets are not used here, and every returned row gets today as its StartDate.
    ''' </summary>
    Function RunDialog(colRequestedDocuments As List(Of clRequestedDocument), Optional strButtonTitle As String = "") As List(Of frmDMSLabel.clPossibleLabels)
        DataBlock.FillControls(Controls, clDataBlock.enFillMode.enFillLists, Nothing)
        cmdVisitObject.Text = CStr(strButtonTitle)
        cmdVisitObject.Enabled = False
        btnCheckAllPublic.Visible = False
        btnUncheckAllPublic.Visible = False
        btnSaveSelection.Visible = False

        picIcon.Image = IconStore.GetImage(xtbl.RD.Table.Icon, 48, clIconStore.enIconState.NormalIcon)
        dCreate.DateValue = Today
        moIdentifier = Nothing

        'Hier noch relevante DMS Typen anzeigen
        With clDataEngine.GetLookupList("DMSTyp", Nothing, False)

            For Each oRequestedDoc In colRequestedDocuments
                Dim strSubject = CStr(oRequestedDoc.DMSType)
                Dim oNewVO As New clPossibleLabels(strSubject, False, oRequestedDoc.Identifier)
                ' A requested document is pre-checked only while it has neither a Receipt nor a
                ' Verified value, so a document already received starts unchecked.
                oNewVO.Checked = Not oRequestedDoc.Receipt.HasValue AndAlso Not oRequestedDoc.Verified.HasValue
                oNewVO.WebPublic = False     'Für Kundendokumente immer nicht web public
                oPossibleLabels.Add(oNewVO)
                ' Whatever is set here is overwritten with Today when the dialog closes with OK.
                oNewVO.StartDate = Today
            Next


        End With

        GridLabels.DataSource = oPossibleLabels
        RefreshOKButton()

        txtDescription.Text = ""

        Dim lstRet As New List(Of frmDMSLabel.clPossibleLabels)
        If ShowDialogWithPos() = DialogResult.OK Then

            For Each oVO In GetLabels()
                oVO.StartDate = Today
                oVO.Description = txtDescription.Text
                lstRet.Add(oVO)
            Next
        End If
        Return lstRet
    End Function

    ''' <summary>
    ''' Scrolls to the first checked row so that preselected types are visible; with no checked row
    ''' it stays at row 0.
    ''' </summary>
    Private Sub Form_Shown() Handles Me.Shown
        Dim i As Integer = 0
        For iRow = 0 To GridLabels.Rows.Count - 1
            If CType(GridLabels.Rows(iRow).DataBoundItem, clPossibleLabels).Checked Then
                i = iRow
                Exit For
            End If
        Next
        GridLabels.FirstDisplayedScrollingRowIndex = i
    End Sub


    Sub New()

        ' Dieser Aufruf ist für Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    ''' <summary>
    ''' Initialized is set only in this constructor, after the designer has built the controls.
    ''' </summary>
    Sub New(oDatablock As clDataBlock)
        MyBase.New(oDatablock, False)

        ' Dieser Aufruf ist für Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Initialized = True
    End Sub

    Private Sub cmdVisitObject_Click(sender As Object, e As EventArgs) Handles cmdVisitObject.Click
        frmMain.GetInstance.DataExplorer.SelectItem(moIdentifier, False)
    End Sub

    ''' <summary>
    ''' Runs on every check change and once from each RunDialog; e.g. 1 checked row gives "1 Barcode
    ''' drucken", while 0 or 3 give the plural form, and 0 also disables OK.
    ''' </summary>
    Private Sub RefreshOKButton() Handles GridLabels.ItemCheckedChanged
        Dim iPos = GetLabels().Count
        cmdOK.Enabled = iPos > 0
        cmdOK.Text = If(iPos <> 1, _TF("{0} Barcodes drucken", GetLabels().Count), _TF("{0} Barcode drucken", GetLabels().Count))

    End Sub

    Private Sub GridLabels_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles GridLabels.CellClick
        If e.RowIndex >= 0 Then
            Dim oCell = GridLabels.Rows(e.RowIndex).Cells(e.ColumnIndex)
            ' Any checkbox cell after the first column flips on a single click instead of needing
            ' a click to enter edit mode first.
            If e.ColumnIndex > 0 AndAlso TypeOf (oCell) Is DataGridViewCheckBoxCell Then
                oCell.Value = Not MakeBool(oCell.Value)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds a new list of the checked rows on each call, in grid order, so callers may keep it.
    ''' </summary>
    Private Function GetLabels() As List(Of clPossibleLabels)
        Dim oReturnList As New List(Of clPossibleLabels)

        For Each oLabel In oPossibleLabels
            If oLabel.Checked Then
                oReturnList.Add(oLabel)
            End If
        Next

        Return oReturnList
    End Function


    ''' <summary>
    ''' The flags are changed on the bound objects rather than through the grid, so the grid is
    ''' repainted and the OK state recomputed by hand.
    ''' </summary>
    Private Sub btnCheckAllTypes_Click(sender As Object, e As EventArgs) Handles btnCheckAllTypes.Click
        For Each oRow In oPossibleLabels
            oRow.Checked = True
        Next

        GridLabels.Refresh()

        cmdOK.Enabled = GetLabels.Count > 0
    End Sub

    Private Sub btnUncheckAllTypes_Click(sender As Object, e As EventArgs) Handles btnUncheckAllTypes.Click
        For Each oRow In oPossibleLabels
            oRow.Checked = False
        Next

        GridLabels.Refresh()
        cmdOK.Enabled = GetLabels.Count > 0
    End Sub

    ''' <summary>
    ''' Only WebPublic changes here, so the OK button does not need updating.
    ''' </summary>
    Private Sub btnCheckAllPublic_Click(sender As Object, e As EventArgs) Handles btnCheckAllPublic.Click
        For Each oRow In oPossibleLabels
            oRow.WebPublic = True
        Next

        GridLabels.Refresh()
    End Sub

    Private Sub btnUncheckAllPublic_Click(sender As Object, e As EventArgs) Handles btnUncheckAllPublic.Click
        For Each oRow In oPossibleLabels
            oRow.WebPublic = False
        Next

        GridLabels.Refresh()
    End Sub

    ''' <summary>
    ''' Writes two comma-terminated subject lists, e.g. "A,B,", into this form's own registry
    ''' section; they are read back by GetDMSRegEntries.
    ''' </summary>
    Private Sub btnSaveSelection_Click(sender As Object, e As EventArgs) Handles btnSaveSelection.Click
        Dim strTypes As String = String.Empty
        Dim strPublicTypes As String = String.Empty

        For Each oRow In oPossibleLabels
            If oRow.Checked Then
                strTypes &= oRow.Subject & ","
            End If

            ' A WebPublic of Nothing counts as not public.
            If oRow.WebPublic.GetValueOrDefault() Then
                strPublicTypes &= oRow.Subject & ","
            End If
        Next

        mdRegistry.SetSetting("PreCheckedDMSTypes", strTypes, mdFormPosition.GetRegSection(Me))
        mdRegistry.SetSetting("PublicDMSTypes", strPublicTypes, mdFormPosition.GetRegSection(Me))

    End Sub

    ''' <summary>
    ''' Merges the two saved lists into Subject → (checked, public); e.g. checked "A,B," and public
    ''' "B,C," give A(True,False), B(True,True), C(False,True).
    ''' </summary>
    Public Function GetDMSRegEntries() As Dictionary(Of String, Tuple(Of Boolean, Boolean))
        Dim oTypeDict As New Dictionary(Of String, Tuple(Of Boolean, Boolean))
        ' RemoveEmptyEntries drops the empty piece after the trailing comma, and an empty setting
        ' yields no entries.
        Dim strChecked = mdRegistry.GetSetting("PreCheckedDMSTypes", "", mdFormPosition.GetRegSection(Me)).Split(","c, StringSplitOptions.RemoveEmptyEntries)

        For Each strDMSType In strChecked
            ' A name listed twice in the same setting only overwrites its own entry again, so
            ' duplicates are harmless.
            If oTypeDict.ContainsKey(strDMSType) Then
                Dim oValueTuple = oTypeDict(strDMSType)
                oTypeDict(strDMSType) = New Tuple(Of Boolean, Boolean)(True, oValueTuple.Item2)
            Else
                oTypeDict.Add(strDMSType, New Tuple(Of Boolean, Boolean)(True, False))
            End If
        Next

        Dim strWebPublic = mdRegistry.GetSetting("PublicDMSTypes", "", mdFormPosition.GetRegSection(Me)).Split(","c, StringSplitOptions.RemoveEmptyEntries)

        For Each strDMSType In strWebPublic
            If oTypeDict.ContainsKey(strDMSType) Then
                Dim oValueTuple = oTypeDict(strDMSType)
                oTypeDict(strDMSType) = New Tuple(Of Boolean, Boolean)(oValueTuple.Item1, True)
            Else
                oTypeDict.Add(strDMSType, New Tuple(Of Boolean, Boolean)(False, True))
            End If
        Next

        Return oTypeDict

    End Function
End Class

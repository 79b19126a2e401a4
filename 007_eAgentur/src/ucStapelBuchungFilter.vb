''' <summary>
''' Builds the WHERE filters for posting-batch lists as group-box controls that share one abstract
''' base. The base keeps an Initialized flag that gates the DataBlock property, offers helpers to
''' create child controls, and raises Changed when its checkbox or a subclass reports a change. One
''' subclass filters by a year or month period chosen from a combo box that Fill builds from the
''' funds' transaction dates. The other filters by owner, holding, contract or a searched accounting
''' target, chosen through dialogs or SetAccountingTarget. Fill (or an Init call) must run before
''' GetSQL or the selection button, because they read the DataBlock and the stored funds.
''' </summary>
Public MustInherit Class ucStapelBuchungFilter
    Inherits ucGroupBox
    Implements ISQL
    '
    Event Changed()
    '
    Private Sub ucStapelBuchungFilter_CheckedChanged(ByVal sender As ucGroupBox, ByVal e As System.EventArgs) Handles Me.CheckedChanged
        ' Toggling the group box's checkbox switches the filter on or off, so listeners are told
        ' to rebuild their query.
        RaiseEvent Changed()
    End Sub
    '
    Public Initialized As Boolean = False
    '
    Private mDataBlock As clDataBlock
    '
    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property DataBlock() As clDataBlock
        Get
            ' DataBlock stays Nothing until a Fill has set Initialized, so anything that reads it
            ' before Fill gets Nothing.
            If Not Initialized Then Return Nothing
            ' The block is cached only once the control sits on a frmManagedForm; until then each
            ' access tries again and returns Nothing.
            If mDataBlock Is Nothing AndAlso TypeOf TopLevelControl Is frmManagedForm Then mDataBlock = CType(TopLevelControl, frmManagedForm).DataBlock
            Return mDataBlock
        End Get
    End Property
    '
    Overridable Sub Fill(ByVal arrFonds() As clFonds)
        ' Set first because the next statement reads DataBlock, which returns Nothing while
        ' Initialized is False. Only the first fund's identifier is used, so the array needs at
        ' least one element.
        Initialized = True
        '
        '#################################
        '# Prerequisites
        DataBlock.FillControls(Controls, clDataBlock.enFillMode.enFillDescAndLists, arrFonds(0).Identifier)
    End Sub
    '
    Overridable Sub Fill(ByVal riAccountingMandator As clRowIdentifier)
        ' Same order as the fund overload: the flag must be set before DataBlock is read, here
        ' keyed by the mandator's identifier.
        Initialized = True
        '
        '#################################
        '# Prerequisites
        DataBlock.FillControls(Controls, clDataBlock.enFillMode.enFillDescAndLists, riAccountingMandator)
    End Sub
    '
    Overridable Sub SetValues(ByVal dDate As Date, ByVal strUser As String)
    End Sub
    '
    Sub RaiseChanged()
        ' VB lets only the declaring class raise an event, so subclasses call this to fire
        ' Changed.
        RaiseEvent Changed()
    End Sub
    '
    Public MustOverride Function GetSQL() As String Implements ISQL.GetSQL
    '
    Protected Function CreateLabel(ByVal oLocation As System.Drawing.Point, ByVal oSize As System.Drawing.Size, ByVal strName As String, ByVal strText As String, Optional ByVal nTextAlign As System.Drawing.ContentAlignment = ContentAlignment.TopLeft) As System.Windows.Forms.Label
        ' With AutoSize on, the label sizes itself to its text, so the given size mainly serves as
        ' a starting value.
        Return New System.Windows.Forms.Label With
               {.AutoSize = True,
                .Location = oLocation,
                .Size = oSize,
                .Name = strName,
                .Text = strText,
                .TextAlign = nTextAlign}
    End Function
    '
    Protected Function CreateTextBox(ByVal oLocation As System.Drawing.Point, ByVal oSize As System.Drawing.Size, ByVal strName As String, ByVal nTabIndex As Integer) As ucCustomFormTextBox
        Dim oTXT As New ucCustomFormTextBox With
            {.Location = oLocation,
             .Size = oSize,
             .Name = strName}
        ' TabStop is set through the Control type, which reaches the base WinForms property even
        ' if the custom box declares its own member of that name.
        DirectCast(oTXT, Control).TabStop = True
        oTXT.TabIndex = nTabIndex
        Return oTXT
    End Function
    '
    Protected Function CreateDateBox(ByVal oLocation As System.Drawing.Point, ByVal oSize As System.Drawing.Size, ByVal strName As String, ByVal nTabIndex As Integer) As ucCustomFormDateField
        Dim oDTF As New ucCustomFormDateField With
            {.Location = oLocation,
             .Size = oSize,
             .Name = strName}
        DirectCast(oDTF, Control).TabStop = True
        oDTF.TabIndex = nTabIndex
        Return oDTF
    End Function
    '
    Protected Function CreateRadioButton(ByVal oLocation As System.Drawing.Point, ByVal oSize As System.Drawing.Size, ByVal strName As String, ByVal strText As String, ByVal bChecked As Boolean, ByVal nTabIndex As Integer) As ucCustomFormRadioButton
        Dim oBtn As New ucCustomFormRadioButton
        oBtn.AutoSize = True
        oBtn.Location = oLocation
        oBtn.Size = oSize
        oBtn.Name = strName
        oBtn.Text = strText
        oBtn.TabStop = True
        oBtn.TabIndex = nTabIndex
        oBtn.UseVisualStyleBackColor = True
        If bChecked Then oBtn.Checked = True
        Return oBtn
    End Function
End Class
'
'#############################################################################
'#############################################################################
Public Class ucStapelBuchungFilterDocumentDate
    Inherits ucStapelBuchungFilter
    '
    Friend WithEvents mctrPeriode As ComboBox
    '
    Public Overrides Function GetSQL() As String
        ' All conditions added below are joined with AND, so a row must meet every one.
        Dim oSQL As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
        oSQL.Logic = WHERE_CLAUSE_LOGIC.LOGIC_AND
        '
        '# Ak Filter
        Dim strPeriode As String = mctrPeriode.Text
        ' This field map entry is the date column that the period range is applied to.
        Dim oFM As FieldMap.Entry = FieldMap("60800")
        '
        If Not String.IsNullOrEmpty(strPeriode) Then
            Dim dFrom As Date
            Dim dTo As Date
            ' The combo holds "yyyy" entries and "yyyy/MM" entries. For "2023/04", Left(4) gives
            ' 2023 and Substring(5,2) gives "04", so the range runs from 2023-04-01 to 2023-04-30.
            If strPeriode.Contains("/") Then
                Dim dMonth As Date = New Date(MakeInt(strPeriode.Left(4)), MakeInt(strPeriode.Substring(5, 2)), 1)
                dFrom = ShiftDateToFirstOfMonth(dMonth)
                dTo = ShiftDateToLastOfMonth(dMonth)
            Else
                ' A year-only entry spans the whole calendar year, January 1 through December 31.
                dFrom = New Date(MakeInt(strPeriode.Left(4)), 1, 1)
                dTo = New Date(MakeInt(strPeriode.Left(4)), 12, 31)
            End If
            oSQL.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData(oFM, dFrom), enClause_Operator.Clause_EqualorGreater))
            ' The upper bound is the day after the end with a strict less-than, so values that
            ' carry a time on the last day still match. For example, "2023/04" gives >= 2023-04-01
            ' and < 2023-05-01. An empty period adds no condition.
            oSQL.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData(oFM, dTo.AddDays(1)), enClause_Operator.Clause_LessThan))
        End If
        '
        Return oSQL.GetSQL
    End Function
    '
    Public Sub SetPeriode(ByVal dDate As Date)
        ' Uses the same "yyyy/MM" format that Fill writes. A month outside the filled range is
        ' added first so that selecting it succeeds.
        Dim strPeriode As String = dDate.Year.ToString & "/" & dDate.Month.ToString("00")
        If Not mctrPeriode.Items.Contains(strPeriode) Then mctrPeriode.Items.Add(strPeriode)
        '
        mctrPeriode.SelectedItem = strPeriode
    End Sub
    '
    Public Sub New()
        InitializeComponent()
    End Sub
    '
    Private Sub InitializeComponent()
        Me.mctrPeriode = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'mctrPeriode
        '
        Me.mctrPeriode.FormattingEnabled = True
        Me.mctrPeriode.Location = New System.Drawing.Point(6, 19)
        Me.mctrPeriode.Name = "mctrPeriode"
        Me.mctrPeriode.Size = New System.Drawing.Size(147, 21)
        Me.mctrPeriode.TabIndex = 5
        '
        'ucStapelBuchungFilterDocumentDate
        '
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.mctrPeriode})
        Me.ResumeLayout(False)

    End Sub
    '
    Public Overrides Sub Fill(ByVal arrFonds() As clFonds)
        ' For each fund, DateMin picks from its first transaction date and, if present,
        ' JournalUntil. A missing JournalUntil passes Nothing, which is the default Date. A second
        ' DateMin then reduces the funds to one start date.
        Dim dFrom As Date = DateMin(Array.ConvertAll(arrFonds, Function(f As clFonds)
                                                                   Return DateMin(f.AccountingMandator.GetFirstTransactionDate, If(f.AccountingMandator.JournalUntil.HasValue, f.AccountingMandator.JournalUntil.Value, Nothing))
                                                               End Function))
        ' Mirrors the start date with DateMax and the funds' last transaction dates to find the
        ' end of the range.
        Dim dTo As Date = DateMax(Array.ConvertAll(arrFonds, Function(f As clFonds)
                                                                 Return DateMax(f.AccountingMandator.GetLastTransactionDate, If(f.AccountingMandator.JournalUntil.HasValue, f.AccountingMandator.JournalUntil.Value, Nothing))
                                                             End Function))
        ' A default (Nothing) start date falls back to today, and so does an end date of
        ' Date.MaxValue, so the loop always has a bounded range.
        If dFrom = Nothing Then dFrom = Today
        If dTo = Date.MaxValue Then dTo = Today
        '
        mctrPeriode.Items.Clear()
        '
        For nMonth As Integer = MonthCount(dFrom) To MonthCount(dTo)
            ' Walks every month between the two dates and inserts a bare year entry before each
            ' January and before the first month. For example, 2022-11 to 2023-02 gives "2022",
            ' "2022/11", "2022/12", "2023", "2023/01", "2023/02".
            Dim dMonth As Date = MonthCount2Date(nMonth)
            If dMonth.Month = 1 OrElse mctrPeriode.Items.Count = 0 Then mctrPeriode.Items.Add(dMonth.Year.ToString)
            mctrPeriode.Items.Add(dMonth.Year.ToString & "/" & dMonth.Month.ToString("00"))
        Next
        '
        Initialized = True
    End Sub
    '
    '
    '
    Private Sub ParametersChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mctrPeriode.SelectedIndexChanged
        ' Only a change made while the combo has focus raises Changed, so the programmatic
        ' selection in SetPeriode stays silent.
        If CType(sender, Control).Focused Then RaiseChanged()
    End Sub
End Class
'
'#############################################################################
'#############################################################################
Public Class ucStapelBuchungFilterAccountingTarget
    Inherits ucStapelBuchungFilter
    '
    Dim mcolFonds As List(Of clFonds)
    ''' <summary>
    ''' Funds come from InitFonds, or an empty list from InitAccountingMandator. The selection
    ''' dialog and the product question read them.
    ''' </summary>
    Dim moSelectedFonds As clFonds
    Dim moSelectedAccountingMandator As clRowIdentifier
    ''' <summary>
    ''' When a target is set, by search or by a "6W" identifier, GetSQL filters on its key and owner
    ''' instead of the holding and contract text.
    ''' </summary>
    Dim moSelectedAccountingTarget As clAccountingTarget

    ''' <summary>
    ''' The three text boxes are read-only and are filled only by the selection paths or
    ''' SetAccountingTarget.
    ''' </summary>
    Friend WithEvents mctrAccountingOwner As ucCustomFormTextBox
    Friend WithEvents mctrHolding As ucCustomFormTextBox
    Friend WithEvents mctrContract As ucCustomFormTextBox
    Friend WithEvents mctrSelection As ucCustomFormButton
    '
    Friend AccountingTargetTable As String = "21"
    '
    Public Overrides Function GetSQL() As String
        Dim oSQL As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
        oSQL.Logic = WHERE_CLAUSE_LOGIC.LOGIC_AND
        '
        '# Filter
        Dim strProductName As String = mctrAccountingOwner.Text
        Dim oFMMO As FieldMap.Entry = FieldMap("60999")
        Dim oFMHolding As FieldMap.Entry = FieldMap("60680")
        Dim oFMContract As FieldMap.Entry = FieldMap("60620")
        Dim oFMVT As FieldMap.Entry = FieldMap("6066W")
        Dim oFMVB As FieldMap.Entry = FieldMap("6076W")

        ' In "21" mode with no searched target, the most specific filled entry wins. A contract
        ' filters by contract; otherwise a holding filters by holding. Otherwise, with only an
        ' owner, rows must have both holding and contract empty.
        If AccountingTargetTable = "21" AndAlso moSelectedAccountingTarget Is Nothing Then
            Dim strHolding As String = mctrHolding.Text
            Dim strContract As String = mctrContract.Text

            If IsNotEmpty(strContract) Then
                oSQL.AddSimplePart(New clRowData.clFieldData(oFMContract, strContract))
            ElseIf IsNotEmpty(strHolding) Then
                oSQL.AddSimplePart(New clRowData.clFieldData(oFMHolding, strHolding))
            ElseIf IsNotEmpty(strProductName) Then
                oSQL.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(oFMHolding))
                oSQL.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(oFMContract))
            End If
        Else
            ' In every other case the target's key and owner are added when a target exists, and
            ' holding and contract must be empty in either case.
            If moSelectedAccountingTarget IsNot Nothing Then
                oSQL.AddSimplePart(New clRowData.clFieldData(oFMVT, moSelectedAccountingTarget.Key))
                oSQL.AddSimplePart(New clRowData.clFieldData(oFMVB, moSelectedAccountingTarget.Owner))
            End If

            oSQL.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(oFMHolding))
            oSQL.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(oFMContract))
        End If
        ' The owner condition is added on every path, whichever branch ran above.
        oSQL.AddSimplePart(New clRowData.clFieldData(oFMMO, strProductName))
        '
        Return oSQL.GetSQL
    End Function
    '
    Public Sub New()
        ' Gives the group box its checkbox, whose toggling raises Changed through the base
        ' handler.
        ShowCheckbox = True
        '
        InitializeComponent()
    End Sub
    '
    Public Sub InitFonds(ByVal colFonds As List(Of clFonds), ByVal oSelectedFonds As clFonds)
        mcolFonds = colFonds
        moSelectedFonds = oSelectedFonds
        ' The owner box starts with the selected fund's owner. InitFonds or InitAccountingMandator
        ' must run before the selection button, which reads mcolFonds.
        mctrAccountingOwner.Text = oSelectedFonds.Owner
    End Sub
    '
    Public Sub InitAccountingMandator(ByVal riAccountingMandator As clRowIdentifier)
        ' Starts with no funds and shows the mandator's key as the owner.
        mcolFonds = New List(Of clFonds)
        moSelectedAccountingMandator = riAccountingMandator
        mctrAccountingOwner.Text = riAccountingMandator.Key
    End Sub
    '
    '
    '
    Private Sub InitializeComponent()
        Me.mctrAccountingOwner = CreateTextBox(New System.Drawing.Point(6, 19), New System.Drawing.Size(119, 20), "mctrProduct", 1)
        Me.mctrAccountingOwner.ReadOnly = True
        Me.mctrHolding = CreateTextBox(New System.Drawing.Point(6, 45), New System.Drawing.Size(119, 20), "mctrHolding", 2)
        Me.mctrHolding.ReadOnly = True
        Me.mctrContract = CreateTextBox(New System.Drawing.Point(6, 71), New System.Drawing.Size(119, 20), "mctrContract", 3)
        Me.mctrContract.ReadOnly = True
        Me.mctrSelection = New ucCustomFormButton
        Me.SuspendLayout()
        '
        'btnSelection
        '
        Me.mctrSelection.Location = New System.Drawing.Point(131, 19)
        Me.mctrSelection.Name = "btnSelection"
        Me.mctrSelection.Text = "..."
        Me.mctrSelection.Size = New System.Drawing.Size(22, Me.mctrContract.Bottom - Me.mctrAccountingOwner.Top)
        Me.mctrSelection.TabIndex = 5
        '
        'ucStapelBuchungFilterAccountingTarget
        '
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.mctrAccountingOwner, Me.mctrHolding, Me.mctrContract, Me.mctrSelection})
        Me.ResumeLayout(False)
    End Sub
    '
    '
    '
    Private Sub btnSelection_Click(sender As Object, e As EventArgs) Handles mctrSelection.Click
        ' Coalesce treats a Nothing table id as "21". Once a target has been chosen, "21" goes to
        ' the search branch instead of the dialog.
        Dim oRI As clRowIdentifier = Nothing
        '
        If Coalesce(AccountingTargetTable, "21") = "21" AndAlso moSelectedAccountingTarget Is Nothing Then
            If IsNotEmpty(mctrContract.Text) Then
                ' The dialog is opened at the most specific level already filled: the contract,
                ' then the holding, and otherwise the product level, using the owner text as the
                ' key.
                oRI = New clRowIdentifier(mctrContract.Text, mctrAccountingOwner.Text, xtbl.VT.Table)
            ElseIf IsNotEmpty(mctrHolding.Text) Then
                oRI = New clRowIdentifier(mctrHolding.Text, mctrAccountingOwner.Text, xtbl.BN.Table)
            Else
                oRI = New clRowIdentifier(mctrAccountingOwner.Text, mctrAccountingOwner.Text, xtbl.PR.Table)
            End If
            '
            Dim oForm As New frmStapelBuchungVertragsAuswahl(DataBlock, oRI, mcolFonds)
            If oForm.ShowDialogWithPos = DialogResult.OK Then
                '
                If oForm.radioContract.Checked Then
                    ' A table "20" row is a contract, so its holding is read from that row's field
                    ' "20610". Any other row's key is treated as a holding and the contract is
                    ' cleared.
                    If oForm.filtertreeContract.SelectedItem.TableID = "20" Then
                        mctrHolding.Text = DataBlock.QueryRow(oForm.filtertreeContract.SelectedItem).FieldData("20610").ValueString
                        mctrContract.Text = oForm.filtertreeContract.SelectedItem.Key
                    Else
                        '
                        '# Other
                        mctrHolding.Text = oForm.filtertreeContract.SelectedItem.Key
                        mctrContract.Text = String.Empty
                    End If
                    mctrAccountingOwner.Text = oForm.filtertreeContract.SelectedItem.Owner
                ElseIf oForm.radioProduct.Checked Then
                    mctrHolding.Text = String.Empty
                    mctrContract.Text = String.Empty
                    ' With several funds, the user is asked for a product, filtered by the first
                    ' fund's company. With a single fund, its product name is used directly.
                    If mcolFonds.Count > 1 Then
                        mctrAccountingOwner.Text = frmComboBoxBox.AskProduct(DataBlock, Nothing, mcolFonds(0).ProductName, "filter,2162A," & mcolFonds(0).Gesellschaft)
                    Else
                        mctrAccountingOwner.Text = mcolFonds(0).ProductName
                    End If
                End If
                ' Changed fires only after the dialog closes with OK. A cancel leaves the boxes
                ' and the filter untouched.
                RaiseChanged()
            End If
        ElseIf AccountingTargetTable.IsAnyOf("23", "2A", "21") Then
            '
            Dim oAT As clAccountingTarget = clAccountingTarget.SearchAccountingTarget(DataBlock, mctrAccountingOwner.Text)
            ' The search uses the owner text. A hit is kept so GetSQL switches to key and owner,
            ' and the holding and contract boxes show the target id and search name. A miss clears
            ' all three.
            If oAT IsNot Nothing Then
                moSelectedAccountingTarget = oAT
                '
                mctrHolding.Text = oAT.TargetID
                mctrContract.Text = oAT.SearchName
            Else
                moSelectedAccountingTarget = Nothing
                '
                mctrHolding.Text = String.Empty
                mctrContract.Text = String.Empty
            End If
            ' Raised after both a hit and a miss, because either changes what GetSQL returns.
            RaiseChanged()
        Else
            ' Other tables only get a hint naming the table, using its friendly name when the
            ' table map knows it.
            ShowHint(_TF("Für ein Buchhaltungsziel der Tabelle {0} ({1}) ist diese Funktion nicht verfügbar", If(TableMap.ContainsKey(AccountingTargetTable), TableMap(AccountingTargetTable).FriendlyName, AccountingTargetTable), AccountingTargetTable))
        End If
    End Sub
    '
    '
    '
    Public Overrides Sub Fill(ByVal arrFonds() As clFonds)
        ' The base Fill sets Initialized and fills the controls once. Tags are then set on holding
        ' and contract, listing the owners of every given fund, and the controls are filled again
        ' so those lists take effect.
        MyBase.Fill(arrFonds)
        '
        mctrHolding.Tag = "list,80000,80000,80930,80999|listall,1|listfilter,80999," & String.Join(",", Array.ConvertAll(arrFonds, Function(f As clFonds)
                                                                                                                                      Return f.Owner
                                                                                                                                  End Function))
        mctrContract.Tag = "list,20000,20000,20930,20999|listall,1|listfilter,20999," & String.Join(",", Array.ConvertAll(arrFonds, Function(f As clFonds)
                                                                                                                                       Return f.Owner
                                                                                                                                   End Function))
        DataBlock.FillControls(Controls, clDataBlock.enFillMode.enFillDescAndLists, arrFonds(0).Identifier)
    End Sub
    '
    <Obsolete("Use SetAccountingTarget instead")> _
    Public Sub SetContract(ByVal oRI As clRowIdentifier)
        ' Kept only as a forwarder; all logic lives in SetAccountingTarget.
        SetAccountingTarget(oRI)
    End Sub
    '
    Private mRI As clRowIdentifier = Nothing
    '
    Public Sub SetAccountingTarget(ByVal oRI As clRowIdentifier)
        ' The identifier is kept for TargetIdentifier. Clearing the searched target sends GetSQL
        ' back to the text-based path unless the "6W" branch sets a new one.
        mRI = oRI
        moSelectedAccountingTarget = Nothing
        '
        If oRI Is Nothing Then
            mctrAccountingOwner.Text = String.Empty
            mctrHolding.Text = String.Empty
            mctrContract.Text = String.Empty
            '
        ElseIf oRI.TableID = "80" Then
            ' Table "80" identifies a holding, so only holding and owner are shown.
            mctrContract.Text = String.Empty
            mctrHolding.Text = oRI.Key
            mctrAccountingOwner.Text = oRI.Owner
            '
        ElseIf oRI.TableID = "20" Then
            mctrContract.Text = oRI.Key
            mctrAccountingOwner.Text = oRI.Owner
            ' The holding is looked up as the first value of field "20610" in rows that match the
            ' contract key and owner.
            mctrHolding.Text = MakeText(DataBlock.GetDom("20610", enDOMFunction.DOMFirst, "20000," & oRI.Key & "&20999," & oRI.Owner))
            '
        ElseIf oRI.TableID = "21" Then
            ' Table "21" carries only an owner, so both finer boxes are cleared.
            mctrContract.Text = String.Empty
            mctrHolding.Text = String.Empty
            mctrAccountingOwner.Text = oRI.Owner
            '
        ElseIf oRI.TableID.IsAnyOf("2A", "23") Then
            ' For "2A" and "23", the key goes into the owner box, which the search branch of the
            ' button then uses as its search text.
            mctrContract.Text = String.Empty
            mctrHolding.Text = String.Empty
            mctrAccountingOwner.Text = oRI.Key
            '
        ElseIf oRI.TableID = "6W" Then
            ' Table "6W" builds a target from the BZ row with that key. The contract box shows the
            ' caption of the target's own identifier when it has one. The owner text is left as it
            ' was.
            mctrHolding.Text = oRI.Key
            '
            Dim oAT As New clAccountingTarget(DataBlock, DataBlock.QueryRow(New clRowIdentifier(oRI.Key, xtbl.BZ.Table)))
            If oAT.TargetIdentifier IsNot Nothing Then
                mctrContract.Text = DataBlock.GetRecordCaption(oAT.TargetIdentifier)
            End If
            moSelectedAccountingTarget = oAT
        End If
        ' Checking the box switches the filter on every time a target is set, including when it is
        ' cleared.
        Checked = True
    End Sub

    Friend ReadOnly Property TargetIdentifier As clRowIdentifier
        Get
            ' Returns the last identifier passed to SetAccountingTarget; picks made in the dialog
            ' or by search do not update it.
            Return mRI
        End Get
    End Property

    Friend ReadOnly Property AccountingTarget As clAccountingTarget
        Get
            ' Returns the target from the last search or from a "6W" identifier, or Nothing.
            Return moSelectedAccountingTarget
        End Get
    End Property
End Class

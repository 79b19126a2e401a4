''' <summary>
''' Auswahldialog: eine Liste (Listen-Tag wie "list,21|filter,..." oder ein festes Array) in einer
''' Combobox, optional mit einer Detailanzeige des gewählten Eintrags; oder mehrere Datensätze einer
''' Tabelle zum Abhaken (AskMultiIdentifiers). Die Shared Ask*-Funktionen sind die üblichen Abfragen
''' nach Kunde, Betreuer, Produkt, Benutzer usw.
''' </summary>
Public Class frmComboBoxBox

    ''' <summary>
    ''' enIsTag means oList is a list tag such as "list,21|filter,..." that goes to
    ''' DataBlock.FillControlList; enIsArray means a fixed array that goes to LoadWithArray. Ask
    ''' also takes the array path for any oList that is not a String, whatever eData says.
    ''' </summary>
    Public Enum enComboBoxData
        enIsTag
        enIsArray
    End Enum

    ''' <summary>
    ''' enComboBox has the same value as enCombo, so callers using either name get the same style.
    ''' </summary>
    Public Enum enStyle
        enCombo
        enComboBox = enCombo
        enSearchBox
        enFilterTree
    End Enum

    ''' <summary>
    ''' Set by each Ask call and read only by UpdateSelection. When True, OK stays disabled until
    ''' the combo has a selected row.
    ''' </summary>
    Private mbMustSelect As Boolean
    ''' <summary>
    ''' Callback from the last Ask call. It runs after UpdateSelection on every combo selection
    ''' change.
    ''' </summary>
    Private moOnSelect As Action
    ''' <summary>
    ''' Holds the rows in the same order as the items of clbMulti, so a checked index i maps
    ''' straight to mlstRows(i).
    ''' </summary>
    Private mlstRows As New List(Of clRowData)

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock, False)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        Me.Initialized = True
    End Sub

    ''' <summary>Der gewählte Datensatz des letzten Ask-Aufrufs.</summary>
    Public ReadOnly Property SelectedIdentifier As clRowIdentifier
        Get
            ' Reads only the combo. The records checked in multi mode come back through the
            ' lstResult list of AskMultiIdentifiers, not through this property.
            Return cboData.SelectedId
        End Get
    End Property

    Public ReadOnly Property SelectedRow As clRowData
        Get
            Return cboData.SelectedRow
        End Get
    End Property

    ''' <summary>
    ''' Zeigt die Liste und gibt True zurück, wenn mit OK bestätigt wurde; strResult ist dann der
    ''' Schlüssel des gewählten Eintrags. oList ist ein Listen-Tag (enIsTag) oder ein Array (enIsArray).
    ''' bMustSelect lässt OK erst mit einer Auswahl zu; strDetailLabel zeigt den gewählten Eintrag
    ''' darunter an, oOnSelect wird bei jedem Wechsel der Auswahl gerufen.
    ''' </summary>
    Public Overridable Function Ask(strTitle As String, strLabel As String, oList As Object, strDefault As String, Optional ByRef strResult As String = Nothing,
                                    Optional eData As enComboBoxData = enComboBoxData.enIsTag, Optional oParent As Form = Nothing,
                                    Optional eStyle As enStyle = enStyle.enCombo, Optional bMustSelect As Boolean = False,
                                    Optional strDetailLabel As String = "", Optional oOnSelect As Action = Nothing) As Boolean
        SetTitle(strTitle)
        lblText.Text = strLabel
        mbMustSelect = bMustSelect
        moOnSelect = oOnSelect
        lblDetail.Text = strDetailLabel
        ' The detail box shows only when a detail label is given. The combo is made visible and
        ' the checklist hidden because the same instance may have been used in multi mode before.
        lblDetail.Visible = IsNotEmpty(strDetailLabel)
        txtDetail.Visible = lblDetail.Visible
        cboData.Visible = True
        clbMulti.Visible = False

        ' The String check means a String() array passed with the default eData still loads as an
        ' array, not as a tag.
        If eData = enComboBoxData.enIsArray OrElse Not TypeOf oList Is String Then
            cboData.LoadWithArray(oList)
        Else
            DataBlock.FillControlList(cboData, New clTagHandler(CStr(oList)), Nothing)
        End If
        ' An empty default leaves the selection to the loader.
        If IsNotEmpty(strDefault) Then cboData.SelectedKey = strDefault
        ' When no default matched and the list has exactly one entry, that entry is selected. This
        ' also enables OK under bMustSelect, e.g. a product list with one product and strDefault
        ' "".
        If cboData.SelectedRow Is Nothing AndAlso cboData.Count = 1 Then cboData.SelectedIndex = 0
        ' Called directly so the OK state and the detail text match the initial selection even
        ' when no SelectedIndexChanged was raised while loading.
        UpdateSelection()

        ' On cancel strResult keeps whatever the caller passed in.
        If ShowDialog(oParent) <> DialogResult.OK Then Return False
        strResult = cboData.SelectedKey
        Return True
    End Function

    ''' <summary>
    ''' Listet die Datensätze der Tabelle strTableID (sonst der letzten Ebene) mit dem statischen
    ''' Filter der Ebene und dem Filter aus dictFilters zum Abhaken; lstResult bekommt die abgehakten.
    ''' </summary>
    Public Function AskMultiIdentifiers(oDataBlock As clDataBlock, strTitle As String, arrTabLevels As ucDataExplorer.TabLevel(),
                                        dictFilters As Dictionary(Of String, String), riParent As clRowIdentifier,
                                        lstResult As List(Of clRowIdentifier), Optional oParent As Form = Nothing,
                                        Optional strTableID As String = Nothing, Optional bCheckAll As Boolean = False) As Boolean
        ' Picks the last level whose Table equals strTableID, or simply the last level when
        ' strTableID is empty. For levels 10 and 20 with strTableID "30", no level matches: oLevel
        ' becomes level 20, but the tag still lists table 30.
        Dim oLevel = arrTabLevels.LastOrDefault(Function(oTest) IsEmpty(strTableID) OrElse oTest.Table = strTableID)
        If oLevel Is Nothing Then oLevel = arrTabLevels.Last
        If IsEmpty(strTableID) Then strTableID = oLevel.Table

        Dim liFilters As New List(Of String)
        ' "|" separates tag parts, so each filter's "|" is replaced by "?". Each filter is then
        ' wrapped in parentheses, and all are joined with "+". Example: static "20005,1" plus
        ' filter "10002,X" gives "list,20|filter,(20005,1)+(10002,X)".
        If IsNotEmpty(oLevel.StaticFilter) Then liFilters.Add("(" & oLevel.StaticFilter.Replace("|", "?") & ")")
        If dictFilters IsNot Nothing Then
            ' Entries with an empty value add no filter; the dictionary keys are not read.
            For Each oFilter In dictFilters.Where(Function(kv) IsNotEmpty(kv.Value))
                liFilters.Add("(" & oFilter.Value.Replace("|", "?") & ")")
            Next
        End If
        Dim strTag As String = "list," & strTableID
        If liFilters.Count > 0 Then strTag &= "|filter," & String.Join("+", liFilters)
        ' A sort part is added only when the level has sort fields.
        If oLevel.SortFields IsNot Nothing AndAlso oLevel.SortFields.Length > 0 Then strTag &= "|listsort," & String.Join(",", oLevel.SortFields)

        SetTitle(strTitle)
        ' Uses the level header if set, otherwise the table's friendly name from TableMap.
        lblText.Text = If(IsNotEmpty(oLevel.Header), oLevel.Header, TableMap(strTableID).FriendlyName)
        ' Switches the form to multi mode: the combo and detail are hidden and the checklist is
        ' shown and emptied.
        cboData.Visible = False
        lblDetail.Visible = False
        txtDetail.Visible = False
        clbMulti.Visible = True
        clbMulti.Items.Clear()
        ' The queried rows are kept in mlstRows, which maps the checked indices back to
        ' identifiers after the dialog closes.
        mlstRows = New clDataListFactory(oDataBlock, New clTagHandler(strTag), riParent, Name).Query().Rows
        For Each oRow In mlstRows
            ' With bCheckAll every row starts checked.
            clbMulti.Items.Add(GetRowText(oRow), bCheckAll)
        Next

        If ShowDialog(oParent) <> DialogResult.OK Then Return False
        ' Results are appended to lstResult in list order; the list is not cleared first, and it
        ' is filled only on OK.
        For Each i As Integer In clbMulti.CheckedIndices
            lstResult.Add(mlstRows(i).Identifier)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Joins the non-empty texts of columns 1 up to the upper bound of RawData, skipping column 0.
    ''' Texts "Müller", "" and "Berlin" give "Müller | Berlin"; a row with no texts shows its Key.
    ''' </summary>
    Private Shared Function GetRowText(oRow As clRowData) As String
        Dim liTexts As New List(Of String)
        For i = 1 To oRow.RawData.GetUpperBound(0)
            If IsNotEmpty(oRow.Text(i)) Then liTexts.Add(oRow.Text(i))
        Next
        Return If(liTexts.Count = 0, oRow.Key, String.Join(" | ", liTexts))
    End Function

    Private Sub UpdateSelection()
        ' In multi mode OK is always enabled, whatever mbMustSelect says.
        btnOK.Enabled = Not mbMustSelect OrElse cboData.SelectedRow IsNot Nothing OrElse clbMulti.Visible
        ' Turns the joined row text into one line per column for the detail box.
        If txtDetail.Visible Then txtDetail.Text = If(cboData.SelectedRow Is Nothing, "", GetRowText(cboData.SelectedRow).Replace(" | ", vbCrLf))
    End Sub

    Private Sub cboData_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboData.SelectedIndexChanged
        UpdateSelection()
        ' The callback runs after the OK state and detail text are updated, so it sees them
        ' current.
        moOnSelect?.Invoke()
    End Sub

#Region "Shared"
    ''' <summary>Einzelauswahl aus einem Listen-Tag; strFilter wird als weiterer Tag-Teil angehängt.</summary>
    Public Shared Function AskEx(oDataBlock As clDataBlock, strTitle As String, strLabel As String, strTag As String,
                                 Optional strDefault As String = "", Optional oParent As Form = Nothing,
                                 Optional eStyle As enStyle = enStyle.enCombo, Optional strFilter As String = "") As String
        ' Returns the key of the chosen record, or Nothing on cancel.
        Dim oRow = AskExRow(oDataBlock, strTitle, strLabel, strTag, strDefault, oParent, eStyle, strFilter)
        Return If(oRow Is Nothing, Nothing, oRow.Key)
    End Function

    ''' <summary>Wie AskEx, gibt aber die Kennung des gewählten Datensatzes zurück (Nothing bei Abbruch).</summary>
    Public Shared Function AskExRow(oDataBlock As clDataBlock, strTitle As String, strLabel As String, strTag As String,
                                    Optional strDefault As String = "", Optional oParent As Form = Nothing,
                                    Optional eStyle As enStyle = enStyle.enCombo, Optional strFilter As String = "") As clRowIdentifier
        ' strFilter must itself be a whole tag part. AskZahlfirma passes "filter,23811,0", which
        ' gives "list,23|filter,23811,0".
        If IsNotEmpty(strFilter) Then strTag &= "|" & strFilter
        Using oFrm As New frmComboBoxBox(oDataBlock)
            Dim strResult As String = Nothing
            ' bMustSelect is always True here, so OK needs a selection. The result is read from
            ' SelectedIdentifier; strResult is unused.
            If Not oFrm.Ask(strTitle, strLabel, strTag, strDefault, strResult, enComboBoxData.enIsTag, oParent, eStyle, True) Then Return Nothing
            Return oFrm.SelectedIdentifier
        End Using
    End Function

    ''' <summary>Auswahl aus einem festen Array (eine oder zwei Dimensionen, die erste Spalte ist der Schlüssel).</summary>
    Public Shared Function AskFixedList(strTitle As String, strLabel As String, oList As Object, strDefault As String, Optional ByRef strResult As String = Nothing,
                                        Optional oParent As Form = Nothing, Optional eStyle As enStyle = enStyle.enCombo,
                                        Optional bMustSelect As Boolean = False) As Boolean
        ' No data block is passed because enIsArray sends the list to LoadWithArray, so the tag
        ' path through DataBlock is never taken.
        Using oFrm As New frmComboBoxBox(Nothing)
            Return oFrm.Ask(strTitle, strLabel, oList, strDefault, strResult, enComboBoxData.enIsArray, oParent, eStyle, bMustSelect)
        End Using
    End Function

    Public Shared Function AskCustomer(oDataBlock As clDataBlock, Optional oParent As Form = Nothing, Optional strDefault As String = "", Optional strFilter As String = "") As String
        ' Customers and carers use the search-box style; the other Ask helpers use the plain
        ' combo.
        Return AskEx(oDataBlock, _T("Kunde wählen"), _T("Kunde:"), "list," & xtbl.KU.TableID, strDefault, oParent, enStyle.enSearchBox, strFilter)
    End Function

    Public Shared Function AskCarer(oDataBlock As clDataBlock, Optional oParent As Form = Nothing, Optional strDefault As String = "", Optional strFilter As String = "") As String
        Return AskEx(oDataBlock, _T("Betreuer wählen"), _T("Betreuer:"), "list,50", strDefault, oParent, enStyle.enSearchBox, strFilter)
    End Function

    Public Shared Function AskUser(oDataBlock As clDataBlock, Optional oParent As Form = Nothing, Optional strDefault As String = "", Optional strFilter As String = "") As String
        Return AskEx(oDataBlock, _T("Benutzer wählen"), _T("Benutzer:"), "list,98", strDefault, oParent, enStyle.enCombo, strFilter)
    End Function

    Public Shared Function AskProduct(oDataBlock As clDataBlock, Optional oParent As Form = Nothing, Optional strDefault As String = "", Optional strFilter As String = "") As String
        Return AskEx(oDataBlock, _T("Produkt wählen"), _T("Produkt:"), "list,21", strDefault, oParent, enStyle.enCombo, strFilter)
    End Function

    Public Shared Function AskMandator(oDataBlock As clDataBlock, Optional oParent As Form = Nothing, Optional strDefault As String = "", Optional strFilter As String = "") As String
        Return AskEx(oDataBlock, _T("Mandant wählen"), _T("Mandant:"), "list,H0", strDefault, oParent, enStyle.enCombo, strFilter)
    End Function

    Public Shared Function AskMandant(oDataBlock As clDataBlock, Optional oParent As Form = Nothing, Optional strDefault As String = "", Optional strFilter As String = "") As String
        Return AskEx(oDataBlock, _T("Mandant wählen"), _T("Mandant:"), "list,24", strDefault, oParent, enStyle.enCombo, strFilter)
    End Function

    ''' <summary>Abrechnungsfirma (Tabelle 23); strFilter ist eine Filterbedingung wie "23811,0".</summary>
    Public Shared Function AskZahlfirma(oDataBlock As clDataBlock, Optional oParent As Form = Nothing, Optional strDefault As String = "", Optional strFilter As String = "") As String
        ' The "filter," prefix is added only when a condition is given; an empty filter adds no
        ' tag part.
        Return AskEx(oDataBlock, _T("Zahlfirma wählen"), _T("Zahlfirma:"), "list,23", strDefault, oParent, enStyle.enCombo,
                     If(IsEmpty(strFilter), "", "filter," & strFilter))
    End Function

    ''' <summary>Abgehakte Produkte (21) und Gesellschaften (2A), als Schlüssel.</summary>
    Public Shared Function AskProductOrCompany(oDataBlock As clDataBlock, Optional oParent As Form = Nothing,
                                               Optional strProductFilter As String = Nothing, Optional strCompanyFilter As String = Nothing) As List(Of String)
        Dim liKeys As New List(Of String)
        ' Products are asked first. The company dialog opens only when no product was checked,
        ' which includes a cancelled product dialog.
        For Each strTable In {"21", "2A"}
            ' Only the dictionary value is used as the filter; the table id as key is not read.
            Dim dictFilters As New Dictionary(Of String, String) From {{strTable, If(strTable = "21", strProductFilter, strCompanyFilter)}}
            liKeys.AddRange(AskMultiIdentifiersEx(oDataBlock, _T("Produkte oder Gesellschaften wählen"),
                                                  {New ucDataExplorer.TabLevel With {.Table = strTable}}, Nothing, oParent, strTable, dictFilters).Select(Function(ri) ri.Key))
            If liKeys.Count > 0 Then Exit For
        Next
        Return liKeys
    End Function

    Public Shared Function AskMultiIdentifiersEx(oDataBlock As clDataBlock, strTitle As String, arrTabLevels As ucDataExplorer.TabLevel(),
                                                 riParent As clRowIdentifier, Optional oParent As Form = Nothing,
                                                 Optional strTableID As String = Nothing, Optional dictFilters As Dictionary(Of String, String) = Nothing) As List(Of clRowIdentifier)
        Dim lstResult As New List(Of clRowIdentifier)
        Using oFrm As New frmComboBoxBox(oDataBlock)
            ' The Boolean result is ignored. A cancelled dialog simply leaves lstResult empty.
            oFrm.AskMultiIdentifiers(oDataBlock, strTitle, arrTabLevels, dictFilters, riParent, lstResult, oParent, strTableID)
        End Using
        Return lstResult
    End Function

    ''' <summary>Verträge (20) zum Abhaken; colFilters hält je Tabelle (10 Kunde, 20 Vertrag) eine Bedingung.</summary>
    Public Shared Function AskContracts(oDataBlock As clDataBlock, oParent As Form, riParent As clRowIdentifier,
                                        colFilters As Dictionary(Of String, String), strTitle As String,
                                        Optional bCheckAll As Boolean = False, Optional strHeader As String = Nothing) As List(Of clRowIdentifier)
        Dim lstResult As New List(Of clRowIdentifier)
        Using oFrm As New frmComboBoxBox(oDataBlock)
            ' The title falls back to "Verträge wählen". The single contract level carries the
            ' optional header, which replaces the table name in the label.
            oFrm.AskMultiIdentifiers(oDataBlock, If(IsNotEmpty(strTitle), strTitle, _T("Verträge wählen")),
                                     {New ucDataExplorer.TabLevel With {.Table = xtbl.VT.TableID, .Header = strHeader}},
                                     colFilters, riParent, lstResult, oParent, xtbl.VT.TableID, bCheckAll)
        End Using
        ' The list is empty when the dialog was cancelled or nothing was checked.
        Return lstResult
    End Function
#End Region

End Class

' Hosts one editor child inside a panel, chosen by field type and the free-edit flag: a combo box
' for lookup or list fields, otherwise a text box, date field, timestamp field or check box. The
' value is kept as one normalized string in mstrValue: invariant-culture numbers, FormatDBDateTime
' dates, and "1"/"0" for booleans. DataChanged fires only when that string actually changes. An
' Init overload must run before Data is set. Until then, setting Data is ignored, unless a combo
' box already exists, in which case the control initializes itself as a non-free-edit string
' field. Children are created lazily, fill the panel and are resized with it, and their change
' events write back into the same value store.
Imports System.Globalization

Public Class ucCustomFormMultiTypeControl
    Inherits Panel
    Implements ICustomFormControl
    Implements ICustomFormControlClearable
    Implements ucSftCombo.CommonProperties

    Public Event DataChanged(sender As Object, e As EventArgs)

    Public Property EditEntriesDelegate As Action(Of Object, EventArgs) Implements ucSftCombo.CommonProperties.EditEntriesDelegate

    Private mstrValue As String
    ''' <summary>
    ''' -1 marks the control as not yet initialized; Initialized tests Type &gt;= 0.
    ''' </summary>
    Private mnType As enFieldType = -1
    Private mbFreeEdit As Boolean = True
    Private mbUnselectEnabled As Boolean = False


    Private moExtension As New clCustomFormControlExtension(Me)

    Public ReadOnly Property Extension As clCustomFormControlExtension Implements ICustomFormControl.Extension
        Get
            Return moExtension
        End Get
    End Property
    ''' <summary>
    ''' Stored for the caller only; nothing in this control reads it.
    ''' </summary>
    Private mTimestamp As Integer = -1


    Public Property Data As Object Implements ICustomFormControl.Data
        Get
            Return mstrValue
        End Get
        Set(value As Object)
            ' Values are converted with MakeText and then normalized by SetControlData, so reading
            ' Data back can differ from what was written. For example, "2.50" on a free-edit float
            ' field parses to 2.5 and is stored as "2.5".
            SetControlData(MakeText(value))
        End Set
    End Property

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return String.IsNullOrEmpty(mstrValue)
        End Get
    End Property

    Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
        Get
            Return "MultiTypeControl"
        End Get
    End Property
    ''' <summary>
    ''' Row count of the last list loaded. LoadComboBox compares against it to decide whether to
    ''' rebuild the combo box.
    ''' </summary>
    Private mnLastComboBoxRowCount As Integer = 0 'combobox should be resized

    Public Property ControlName As String Implements ICustomFormControl.ControlName
        Get
            Return Extension.Name
        End Get
        Set(value As String)
            Extension.Name = value
        End Set
    End Property

    Public Sub SetFocus() Implements ICustomFormControl.SetFocus
        MyBase.Select()
    End Sub

    Public ReadOnly Property Initialized As Boolean
        Get
            Return Type >= 0
        End Get
    End Property
    Public ReadOnly Property Type As enFieldType
        Get
            Return mnType
        End Get
    End Property
    Public ReadOnly Property FreeEdit As Boolean
        Get
            Return mbFreeEdit
        End Get
    End Property
    ''' <summary>
    ''' a timestamp provided by the user to make decisions possible if value is outdated when raising the 'Changed'-Event 
    ''' </summary>
    Public Property Timestamp As Integer Implements ucSftCombo.CommonProperties.Timestamp
        Get
            Return mTimestamp
        End Get
        Set(value As Integer)
            mTimestamp = value
        End Set
    End Property

    Public Overloads Sub Init(nType As enFieldType, bFreeEdit As Boolean)
        ' The child is rebuilt only when the type or flag changes: the old editor is hidden using
        ' the old settings, then the new editor is shown and receives the stored value. A repeated
        ' call with the same arguments keeps the child but still clears the edit delegate.
        If (nType <> mnType) OrElse (bFreeEdit <> mbFreeEdit) Then
            ShowControl(False)
            mnType = nType
            mbFreeEdit = bFreeEdit
            ShowControl(True)
        End If

        EditEntriesDelegate = Nothing

    End Sub

    ''' <summary>
    ''' Unlike the plain overload, this always hides and re-shows the editor. It forces
    ''' non-free-edit, so the editor is always the combo box, and then fills it from the lookup
    ''' group.
    ''' </summary>
    Public Overloads Sub Init(nType As enFieldType, strLookupGroup As String, oDataBlock As clDataBlock, Optional bUnselectEnabled As Boolean = False)
        Dim oList As New clDataListFactory(oDataBlock, New clTagHandler("lookup," & strLookupGroup), Nothing, ControlName)
        ShowControl(False)
        mnType = nType
        mbFreeEdit = False
        mbUnselectEnabled = bUnselectEnabled
        ShowControl(True)
        LoadComboBox(oList)


        ' The lambda captures strLookupGroup and oDataBlock, so the context menu can reload the
        ' same lookup list once the edit dialog reports a change.
        EditEntriesDelegate =
            Sub()
                If LookupList.ShowEditDialog(strLookupGroup, FindForm) Then
                    LoadComboBox(New clDataListFactory(oDataBlock, New clTagHandler("lookup," & strLookupGroup), Nothing, ControlName))
                End If

            End Sub

    End Sub

    Public Overloads Sub InitWithPWTable(nType As enFieldType, strProperty As String, oDataBlock As clDataBlock)
        ' Only strProperty varies in the tag. No edit delegate is set, so no context menu is
        ' offered for these fields.
        Dim oList As New clDataListFactory(oDataBlock, New clTagHandler("list,7P000,7P801|listfilter,7P67N," & strProperty & "|hideold"), Nothing, ControlName)
        ShowControl(False)
        mnType = nType
        mbFreeEdit = False
        ShowControl(True)
        LoadComboBox(oList)
        EditEntriesDelegate = Nothing
    End Sub

    Private Sub LoadComboBox(oList As clDataListFactory)
        Dim oData As clDataEngine.clGetListData = oList.Query()
        Dim oCombo As ucCustomFormComboBox = GetComboBox(True)

        ' When the new list is shorter than the previous one, the old combo box is removed and a
        ' fresh one is built. moComboBox must be cleared first, or GetComboBox would return the
        ' old instance. For example, 10 rows followed by 4 forces a rebuild, while 4 followed by
        ' 10 reuses the box.
        If mnLastComboBoxRowCount > oData.Rows.Count Then
            'Reset combobox to avoid empty lines in databind 
            moComboBox = Nothing
            'Load Method is too slow --> because of event DataGridview Handle_Graph... build new combobox
            MyBase.Controls.Remove(oCombo)
            oCombo = GetComboBox(True)
        End If

        oCombo.UnselectEnabled = mbUnselectEnabled
        oCombo.LoadWithArray(oData, False, oList.HiddenFieldID)
        ' Recorded for the comparison on the next load.
        mnLastComboBoxRowCount = oData.Rows.Count
    End Sub

    ''' <summary>
    ''' With bShow False, GetControl never creates an editor, so hiding touches only an existing
    ''' one. Showing may create the editor, and pushing the stored value can raise DataChanged when
    ''' normalization alters the string.
    ''' </summary>
    Private Sub ShowControl(bShow As Boolean)
        Dim oCtrl As ICustomFormControl = GetControl(bShow)

        If oCtrl IsNot Nothing Then
            oCtrl.Extension.Control.Visible = bShow
            If bShow Then
                SetControlData(mstrValue)
            End If
        End If
    End Sub

    Private Sub SetControlData(strValue As String)
        ' Here Init shows the combo box with the previously stored value, and the new string is
        ' then stored and reported at the end of this method.
        If (Not Initialized) AndAlso (GetComboBox(False) IsNot Nothing) Then
            Init(enFieldType.enString, False)

        ElseIf Initialized Then
            If Not FreeEdit Then
                GetComboBox(True).SetSelectedKey(strValue, True)
            Else
                'Bug#86493-V18663 Abfrage ob Wert=9223372036854775807 zu runden > Beginn
                'Beispiel Menge symbol "*" wird in DB als 9223372036854775807 geschreiben 
                'Bei Rundung Fehler: Der angegebene Wert für den Typ vom Type Integer liegt nicht im Wertebereich 

                Select Case Type
                    Case enFieldType.enInt, enFieldType.enFloat
                        If mdTools.IsNotEmpty(strValue) Then
                            Dim nValue As Double

                            ' The invariant parse is tried first, with MakeDouble as the fallback
                            ' for other formats. The stored string is then rebuilt from the
                            ' double, so "007" becomes "7".
                            If Not Double.TryParse(strValue, NumberStyles.Float, NumberFormatInfo.InvariantInfo, nValue) Then
                                nValue = MakeDouble(strValue, Nothing)
                            End If

                            GetTextBox(True).Data = nValue
                            strValue = String.Format(CultureInfo.InvariantCulture, "{0}", nValue)
                        Else
                            GetTextBox(True).Data = strValue
                        End If
                    Case enFieldType.enDate
                        ' The value is read back from the field and reformatted, so text the date
                        ' field cannot turn into a date is stored as Nothing.
                        GetDateField(True).Value = strValue

                        If GetDateField(True).DateValue.HasValue Then
                            strValue = FormatDBDateTime(GetDateField(True).DateValue.Value)
                        Else
                            strValue = Nothing
                        End If

                    ' Same round trip as the date branch, but on the separate timestamp field,
                    ' which shows time.
                    Case enFieldType.enTimeStamp
                        GetTimeStampField(True).Value = strValue

                        If GetTimeStampField(True).DateValue.HasValue Then
                            strValue = FormatDBDateTime(GetTimeStampField(True).DateValue.Value)
                        Else
                            strValue = Nothing
                        End If

                    Case enFieldType.enBool
                        GetCheckBox(True).Value = MakeBool(strValue)
                        ' Booleans are stored as "1" or "0", whatever form the input took.
                        strValue = If(GetCheckBox(True).Value, "1", "0")

                    Case Else
                        ' String and untyped fields are stored exactly as given, without
                        ' normalization.
                        GetTextBox(True).Text = strValue
                End Select
            End If
        Else
            Return
        End If

        ' Every initialized branch ends here; the event fires only if the normalized string
        ' differs from the stored one.
        SetValueAndRaiseDataChanged(strValue)
    End Sub

    Public Overridable Sub Clear() Implements ICustomFormControlClearable.Clear


        'Bug#79835-V17802 wird kein Wert vorgegeben, dann ComboBox leer lassen 
        If Initialized AndAlso TypeOf Tag Is String AndAlso
           mdTools.IsNotEmpty(MakeText(Tag)) Then

            ' Only an existing child is cleared. mstrValue changes only through that child's
            ' change event.
            Dim oCtrl As ICustomFormControl = GetControl(False)

            If oCtrl IsNot Nothing Then
                If TypeOf oCtrl Is ICustomFormControlClearable Then
                    DirectCast(oCtrl, ICustomFormControlClearable).Clear()
                Else
                    oCtrl.Data = Nothing
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns Nothing before Init. Non-free-edit always maps to the combo box, whatever the type;
    ''' free-edit int and float share the text box with strings.
    ''' </summary>
    Private Function GetControl(bCreateIfNeccessary As Boolean) As ICustomFormControl
        If Not Initialized Then
            Return Nothing

        ElseIf Not FreeEdit Then
            Return GetComboBox(bCreateIfNeccessary)

        Else
            Select Case Type
                Case enFieldType.enString, enFieldType.enInt, enFieldType.enFloat
                    Return GetTextBox(bCreateIfNeccessary)

                Case enFieldType.enDate
                    Return GetDateField(bCreateIfNeccessary)

                Case enFieldType.enTimeStamp
                    Return GetTimeStampField(bCreateIfNeccessary)

                Case enFieldType.enBool
                    Return GetCheckBox(bCreateIfNeccessary)

                Case Else
                    'Field without type. This is treated as textbox
                    Return GetTextBox(bCreateIfNeccessary)
            End Select
        End If
    End Function

#Region "Child Controls"
    Private WithEvents moComboBox As ucCustomFormComboBox
    Public Function GetComboBox(Optional bCreateIfNeccessary As Boolean = True) As ucCustomFormComboBox
        Return GetOrAddControl(Of ucCustomFormComboBox, ucCustomFormComboBox)(moComboBox, bCreateIfNeccessary)
    End Function

    Private WithEvents moTextBox As ucCustomFormTextBox
    Public Function GetTextBox(Optional bCreateIfNeccessary As Boolean = True) As ucCustomFormTextBox
        GetTextBox = GetOrAddControl(Of ucCustomFormTextBox, ucCustomFormTextBox)(moTextBox, bCreateIfNeccessary)

        ' The format provider is replaced on each call, including when the text box already
        ' existed.
        If Type > 0 Then
            GetTextBox.FormatProvider = New clFormatProvider("", Type)
        End If
    End Function

    Private WithEvents moDateField As ucCustomFormDateField
    Public Function GetDateField(Optional bCreateIfNeccessary As Boolean = True) As ucCustomFormDateField
        Return GetOrAddControl(Of ucCustomFormDateField, ucCustomFormDateField)(moDateField, bCreateIfNeccessary)
    End Function

    Private WithEvents moTimeStampField As ucCustomFormDateField
    Public Function GetTimeStampField(Optional bCreateIfNeccessary As Boolean = True) As ucCustomFormDateField
        ' The flag is taken before GetOrAddControl, so WithTime is set only on the call that finds
        ' the field missing, and a caller's later change to WithTime is kept.
        Dim bCreatedBecauseOfQuery As Boolean = moTimeStampField Is Nothing
        GetTimeStampField = GetOrAddControl(Of ucCustomFormDateField, ucCustomFormDateField)(moTimeStampField, bCreateIfNeccessary)

        If bCreatedBecauseOfQuery Then
            GetTimeStampField.WithTime = True 'If NOT yet created by user, show with time
        End If
    End Function

    Private WithEvents moCheckBox As ucCustomFormCheckBox
#End Region

    Public Sub New()
        ' Keeps the panel at least 21 pixels tall, so a child sized to the panel stays visible.
        Me.MinimumSize = New Drawing.Size(0, 21)
    End Sub

    Public Function GetCheckBox(Optional bCreateIfNeccessary As Boolean = True) As ucCustomFormCheckBox
        Return GetOrAddControl(Of ucCustomFormCheckBox, ucCustomFormCheckBox)(moCheckBox, bCreateIfNeccessary)
    End Function

    ''' <summary>
    ''' T is cast through ICustomFormControl, so a type not implementing it throws
    ''' InvalidCastException. The ByRef assignment goes back into the WithEvents field, which
    ''' attaches the Handles methods below. New children sit at the top left corner and take the
    ''' panel's current size.
    ''' </summary>
    Private Function GetOrAddControl(Of T As New, T2 As Control)(ByRef oCtrl As T2, bCreateIfNeccessary As Boolean) As T2
        If (oCtrl Is Nothing) AndAlso bCreateIfNeccessary Then
            oCtrl = DirectCast(DirectCast(New T, ICustomFormControl), T2)
            oCtrl.Left = 0
            oCtrl.Top = 0
            oCtrl.Size = MyBase.Size
            MyBase.Controls.Add(oCtrl)
        End If

        Return oCtrl
    End Function

    Private Sub SetValueAndRaiseDataChanged(strValue As String)
        ' VB string comparison treats Nothing and "" as equal, so a change between them raises no
        ' event.
        If mstrValue <> strValue Then
            mstrValue = strValue
            RaiseEvent DataChanged(Me, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Resizes every child created so far, not only the visible one.
    ''' </summary>
    Private Sub ucCustomFormMultiTypeControl_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If moComboBox IsNot Nothing Then
            moComboBox.Size = MyBase.Size
        End If

        If moTextBox IsNot Nothing Then
            moTextBox.Size = MyBase.Size
        End If

        If moDateField IsNot Nothing Then
            moDateField.Size = MyBase.Size
        End If

        If moTimeStampField IsNot Nothing Then
            moTimeStampField.Size = MyBase.Size
        End If

        If moCheckBox IsNot Nothing Then
            moCheckBox.Size = MyBase.Size
        End If
    End Sub

    Private Sub moComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles moComboBox.SelectedIndexChanged
        SetValueAndRaiseDataChanged(moComboBox.SelectedKey)
    End Sub

    ''' <summary>
    ''' Empty text is stored unchanged. Int and float text is replaced by the invariant form of the
    ''' text box's parsed Data, so the stored value follows the parsed number rather than the typed
    ''' characters.
    ''' </summary>
    Private Sub moTextBox_TextChanged(sender As Object, e As EventArgs) Handles moTextBox.TextChanged
        Dim strValue As String = moTextBox.Text

        If mdTools.IsNotEmpty(strValue) Then
            Select Case Type
                Case enFieldType.enInt
                    strValue = String.Format(CultureInfo.InvariantCulture, "{0}", MakeInt(moTextBox.Data))
                Case enFieldType.enFloat
                    strValue = String.Format(CultureInfo.InvariantCulture, "{0}", MakeDouble(moTextBox.Data, Nothing))
            End Select
        End If

        SetValueAndRaiseDataChanged(strValue)
    End Sub


    Private Sub moDateField_Changed(sender As Object, e As EventArgs) Handles moDateField.Changed
        If moDateField.DateValue.HasValue Then
            SetValueAndRaiseDataChanged(FormatDBDateTime(moDateField.DateValue.Value))
        Else
            SetValueAndRaiseDataChanged(Nothing)
        End If
    End Sub

    Private Sub moTimeStampField_Changed(sender As Object, e As EventArgs) Handles moTimeStampField.Changed
        If moTimeStampField.DateValue.HasValue Then
            SetValueAndRaiseDataChanged(FormatDBDateTime(moTimeStampField.DateValue.Value))
        Else
            SetValueAndRaiseDataChanged(Nothing)
        End If
    End Sub

    Private Sub moCheckBox_Changed(sender As Object, e As EventArgs) Handles moCheckBox.CheckedChanged
        SetValueAndRaiseDataChanged(If(moCheckBox.Checked, "1", "0"))
    End Sub

    ''' <summary>
    ''' Handles right clicks on both the combo box and the panel. The menu appears only when an edit
    ''' delegate exists, which only the lookup Init sets, and only near the right edge. For example,
    ''' with a width of 200, X must fall between 175 and 200 as tested by Between.
    ''' </summary>
    Private Sub moComboBox_MouseDown(sender As Object, e As MouseEventArgs) Handles moComboBox.MouseDown, MyBase.MouseDown
        If (moComboBox IsNot Nothing) AndAlso
           (EditEntriesDelegate IsNot Nothing) AndAlso
           (e.Button = MouseButtons.Right) AndAlso
           Between(e.X, MyBase.Width - 25, MyBase.Width) Then

            Dim oContextMenuStrip As New ContextMenuStrip()

            oContextMenuStrip.Items.Add(New ToolStripMenuItem("Einträge bearbeiten", Nothing, Sub(s As Object, args As EventArgs) EditEntriesDelegate.Invoke(Me, EventArgs.Empty)))

            ' e.Location is relative to the control that raised the event, so the menu opens at
            ' the click point on either control.
            oContextMenuStrip.Show(DirectCast(sender, Control), e.Location)

        End If
    End Sub

    ''' <summary>
    ''' Required by ucSftCombo.CommonProperties; the body is empty, so lists reach the combo box
    ''' only through the Init overloads.
    ''' </summary>
    Public Sub LoadWithArray(arrData As Object, Optional bEnableVoidSelection As Boolean = False, Optional strHideRowsFieldID As String = Nothing) Implements ucSftCombo.CommonProperties.LoadWithArray
    End Sub
End Class

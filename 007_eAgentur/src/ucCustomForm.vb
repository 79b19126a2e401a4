Imports System.Reflection

''' <summary>
''' Runtime of a custom form: builds its controls from the form's XML (clCustomFormSerializer),
''' fills them from the data block, runs the form's script (a BaseCustomForm class in the XML's
''' code node) and saves the gathered field data.
''' </summary>
Public Class ucCustomForm
    Inherits ucManagedControl
    Implements clDataBlock.IFillable

    Public Enum enControlEvent
        enOnAfterFillForm
        enOnSave
        enMultirowSelectRow
        enMultirowDeselectRow
        enBeforeControlEvalButBehindDataBlockFill
        enBehindControlEvalBeforeDataBlockFill
        enBehindControlEvalBehindDataBlockFill
    End Enum

    Public Class KeyDownEventArgs
        Inherits EventArgs
        Public ReadOnly KeyCode As Keys
        Public ReadOnly Shift As Keys
        Public Sub New(nKeyCode As Keys, nShift As Keys)
            KeyCode = nKeyCode
            Shift = nShift
        End Sub
    End Class

    Public Class ActionEventArgs
        Inherits EventArgs
        Public ReadOnly ActionID As String
        Public ReadOnly Parameters As Object()
        Public Sub New(strActionID As String, arrParameters As Object())
            ActionID = strActionID
            Parameters = arrParameters
        End Sub
    End Class

    Public Shadows Event KeyDown(Sender As Object, e As KeyDownEventArgs)
    ''' <summary>An action that the form's script does not define goes to the host.</summary>
    Public Event Action(Sender As Object, e As ActionEventArgs)

    ' item type of the XML (lower case) -> control class
    Private Shared ReadOnly gmItemTypes As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase) From {
        {"textbox", GetType(ucCustomFormTextBox)}, {"textfield", GetType(ucCustomFormTextBox)},
        {"label", GetType(ucCustomFormLabel)}, {"frame", GetType(ucCustomFormGroupBox)},
        {"tabcontrol", GetType(ucCustomFormTabControl)}, {"tabpage", GetType(ucCustomFormTabPage)},
        {"datefield", GetType(ucCustomFormDateField)}, {"searchbox", GetType(ucSearchBox)},
        {"combobox", GetType(ucCustomFormComboBox)}, {"checkbox", GetType(ucCustomFormCheckBox)},
        {"image", GetType(ucCustomFormPictureBox)}, {"commandbutton", GetType(ucCustomFormButton)},
        {"picturebutton", GetType(ucCustomFormPictureButton)}, {"multivaluebox", GetType(ucCustomFormMultiValueBox)},
        {"multitypecontrol", GetType(ucCustomFormMultiTypeControl)}, {"customform", GetType(ucCustomFormControl)},
        {"datagridview", GetType(ucCustomDataGridView)}, {"masterdetail", GetType(ucCustomFormMasterDetail)},
        {"fileviewer", GetType(ucCustomFormFileViewer)}, {"progress", GetType(ucCustomFormProgress)},
        {"slider", GetType(ucCustomFormSlider)}, {"hyperlink", GetType(ucCustomFormHyperlink)},
        {"badge", GetType(ucCustomFormBadge)}, {"shape", GetType(ucCustomFormShape)},
        {"tabdefcontrol", GetType(ucCustomFormTabDefControl)}, {"htmleditbox", GetType(ucCustomFormHtmlEditBox)},
        {"calendar", GetType(ucCustomFormCalendar)}, {"validation", GetType(ucCustomFormValidationResult)},
        {"additionaldatabox", GetType(ucCustomFormAdditionalDataBox)}, {"blobcontrol", GetType(ucCustomFormBlobControl)},
        {"printercombo", GetType(ucPrinterCombo)}, {"datenavigator", GetType(ucCustomFormDateNavigator)},
        {"radiobutton", GetType(ucCustomFormRadioButton)},
        {"address", GetType(ucCustomFormAddress)}, {"richtextbox", GetType(ucRichTextBox)}}

    Public Shared ReadOnly ComboBoxDropdownWidth As New Lazy(Of Integer)(Function() SystemInformation.VerticalScrollBarWidth + 2)
    Private Shared gm_nComboBoxItemHeight As Integer = 0

    Private mstrCustomFormName As String
    Private mstrCode As String = ""
    Private moScript As mdBaseScripts.BaseCustomForm
    Protected moFillBase As clRowIdentifier
    Private mbDirty As Boolean
    Private moDesignSize As Size = Size.Empty
    Private moToolTip As New ToolTip

    Public Property IsNewRecord As Boolean
    Public Property ConstantValues As String
    Public Property ShowLogButton As Boolean = True
    Public Property LogButtonPos As Point
    ''' <summary>Set by the designer code of the hosting forms; the component's own DesignMode is protected and read-only.</summary>
    Public Shadows Property DesignMode As Boolean
    Public Property ParentControl As Control
    Public Property CloseNotified As Boolean
    ''' <summary>Field ID -> control that shows it (tags get/set/desc).</summary>
    Public ReadOnly UsedFields As New Dictionary(Of String, Control)
    Public ReadOnly PrefetchProperties As New Dictionary(Of String, clMimevelData.clPropertyRequest)
    Public Property Prefetch As clMimevelData.clResult

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock)
        Initialized = True
    End Sub

    Public Sub New(DataBlock As clDataBlock, strCustomFormName As String)
        MyBase.New(DataBlock)
        mstrCustomFormName = strCustomFormName
        Name = strCustomFormName
        Initialized = True
    End Sub

#Region "Loading"

    Public Shared Function Factory(oDataBlock As clDataBlock, strCustomForm As String) As ucCustomForm
        Return New clCustomForm.clCustomFormInfo(strCustomForm).Factory(oDataBlock)
    End Function

    Public ReadOnly Property CustomFormName As String
        Get
            Return mstrCustomFormName
        End Get
    End Property

    Public ReadOnly Property ControlsInternal As Control.ControlCollection
        Get
            Return Controls
        End Get
    End Property

    Public Property Code As String
        Get
            Return mstrCode
        End Get
        Set(value As String)
            mstrCode = value
        End Set
    End Property

    Public Function LoadXML(oDataBlock As clDataBlock, strCustomFormName As String, strSpecialForm As String) As Boolean
        If oDataBlock IsNot Nothing Then DataBlock = oDataBlock
        Return LoadXML(GetCustomForm(InternalGetDataBlock(), strCustomFormName, False, strSpecialForm))
    End Function

    Public Function LoadXML(oCFInfo As clCustomForm.clCustomFormInfo) As Boolean
        If oCFInfo Is Nothing Then Return False
        Return LoadXML(oCFInfo.XML, oCFInfo.RealName)
    End Function

    ''' <summary>
    ''' Replaces the controls by those of strXml and compiles the form's script, if it has one.
    ''' </summary>
    Public Function LoadXML(strXml As String, strCustomFormName As String) As Boolean
        SuspendLayout()
        Try
            Controls.Clear()
            UsedFields.Clear()
            moDesignSize = Size.Empty
            mstrCode = ""
            moScript = Nothing
            mstrCustomFormName = strCustomFormName
            Dim oSerializer As New clCustomFormSerializer(Me)
            oSerializer.XML = strXml
            If moDesignSize.IsEmpty Then moDesignSize = GetNeededSize()
        Finally
            ResumeLayout(True)
        End Try
        If IsNotEmpty(mstrCode) AndAlso Not InDesignMode Then
            moScript = TryCast(ScriptManager.GetScriptInstance(InternalGetDataBlock(), mstrCode, "ucCustomForm." & strCustomFormName), mdBaseScripts.BaseCustomForm)
            If moScript IsNot Nothing Then
                moScript.AddObject("me", Me)
                For Each strMethod As String In {"Form_InitializeComponents", "Form_Load"}
                    If moScript.FunctionExists(strMethod) Then moScript.Run(strMethod)
                Next
            End If
        End If
        Return True
    End Function

    Public Sub SetDesignSizeFromXml(nWidthTwips As Integer, nHeightTwips As Integer)
        moDesignSize = New Size(CInt(TwipsToPixelsX(nWidthTwips)), CInt(TwipsToPixelsY(nHeightTwips)))
    End Sub

    ''' <summary>Size the form needs unscaled: the XML's design size, else the extent of its controls.</summary>
    Public ReadOnly Property NeededDesignSize As Size
        Get
            Return If(moDesignSize.IsEmpty, GetNeededSize(), moDesignSize)
        End Get
    End Property

    Public ReadOnly Property NeededScaledSize As Size
        Get
            Return GetAutoScaled(NeededDesignSize)
        End Get
    End Property

    Private Function GetNeededSize() As Size
        Dim nRight As Integer = 0, nBottom As Integer = 0
        For Each oControl As Control In Controls
            nRight = Math.Max(nRight, oControl.Right)
            nBottom = Math.Max(nBottom, oControl.Bottom)
        Next
        Return New Size(nRight + Padding.Right, nBottom + Padding.Bottom)
    End Function

    Public Shared Function GetClassNameFromItemType(strItemType As String) As String
        Dim oType As Type = Nothing
        If strItemType IsNot Nothing AndAlso gmItemTypes.TryGetValue(strItemType, oType) Then Return oType.Name
        Return Nothing
    End Function

    Public Function NewItem(strItemType As String) As ICustomFormControl
        Dim oType As Type = Nothing
        If strItemType Is Nothing OrElse Not gmItemTypes.TryGetValue(strItemType, oType) Then
            Throw New mimevel.common.Exceptions.MimevelException(_TF("Unbekannter Steuerelementtyp {0}", strItemType))
        End If
        Return DirectCast(Activator.CreateInstance(oType), ICustomFormControl)
    End Function

    ''' <summary>
    ''' Creates an item of the XML: inherited defaults first, then its own properties; it goes into
    ''' oParent or the form itself.
    ''' </summary>
    Public Function AddItem(strItemType As String, oProperties As Dictionary(Of String, String), oFont As Font,
                            oDefaultProperties As Dictionary(Of String, String), oParent As Control) As Control
        Dim oItem As ICustomFormControl = NewItem(strItemType)
        Dim oControl As Control = DirectCast(oItem, Control)
        Dim colProps As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If oDefaultProperties IsNot Nothing Then
            For Each kvp In oDefaultProperties
                If Not kvp.Key.EqualsCI("row") Then colProps(kvp.Key) = kvp.Value
            Next
        End If
        For Each kvp In oProperties
            colProps(kvp.Key) = kvp.Value
        Next
        If oFont IsNot Nothing Then oControl.Font = oFont
        oItem.Extension.SetProperties(colProps)
        If colProps.ContainsKey("name") Then oItem.ControlName = colProps("name")
        If IsNotEmpty(oItem.ControlName) AndAlso String.IsNullOrEmpty(oControl.Name) Then oControl.Name = oItem.ControlName

        For Each strTag As String In {"get", "set", "desc"}
            If oItem.Extension.TagHandler IsNot Nothing AndAlso oItem.Extension.TagHandler.Exists(strTag) Then
                Dim strFieldID As String = oItem.Extension.TagHandler(strTag)
                If IsNotEmpty(strFieldID) AndAlso Not UsedFields.ContainsKey(strFieldID) Then UsedFields.Add(strFieldID, oControl)
            End If
        Next

        AddHandler oControl.KeyDown, AddressOf Item_KeyDown
        AddHandler oControl.TextChanged, AddressOf Item_Changed
        If oParent IsNot Nothing Then oParent.Controls.Add(oControl) Else Controls.Add(oControl)
        Return oControl
    End Function

    Private Sub Item_KeyDown(sender As Object, e As KeyEventArgs)
        RaiseEvent KeyDown(sender, New KeyDownEventArgs(e.KeyCode, e.Modifiers))
        RaiseKeyDown(sender, e)
    End Sub

    Private Sub Item_Changed(sender As Object, e As EventArgs)
        If moSuppressChangedEvent.IsLocked Then Return
        Dim oItem As ICustomFormControl = TryCast(sender, ICustomFormControl)
        SetDirty(sender, If(oItem IsNot Nothing, oItem.Extension.GetFieldIDSet(), Nothing))
    End Sub

#End Region

#Region "Controls"

    Public Function TryGetControl(strName As String) As Control
        Return FindControl(Controls, strName)
    End Function

    Public Function GetControl(strName As String) As Control
        Dim oControl As Control = TryGetControl(strName)
        If oControl Is Nothing Then Throw New mimevel.common.Exceptions.MimevelException(_TF("Das Steuerelement {0} gibt es in der Maske {1} nicht", strName, mstrCustomFormName))
        Return oControl
    End Function

    Public Function GetControl(Of T As Control)(strName As String) As T
        Return DirectCast(GetControl(strName), T)
    End Function

    Private Shared Function FindControl(colControls As Control.ControlCollection, strName As String) As Control
        For Each oControl As Control In colControls
            Dim oItem As ICustomFormControl = TryCast(oControl, ICustomFormControl)
            If (oItem IsNot Nothing AndAlso oItem.ControlName.EqualsCI(strName)) OrElse oControl.Name.EqualsCI(strName) Then Return oControl
            If TypeOf oControl Is ucCustomForm Then Continue For
            Dim oFound As Control = FindControl(oControl.Controls, strName)
            If oFound IsNot Nothing Then Return oFound
        Next
        Return Nothing
    End Function

    Private Shared Iterator Function GetItems(colControls As Control.ControlCollection) As IEnumerable(Of ICustomFormControl)
        For Each oControl As Control In colControls
            If TypeOf oControl Is ICustomFormControl Then Yield DirectCast(oControl, ICustomFormControl)
            If TypeOf oControl Is ucCustomForm Then Continue For
            For Each oItem In GetItems(oControl.Controls)
                Yield oItem
            Next
        Next
    End Function

    ''' <summary>Data of each named control, by its name.</summary>
    Public Function GatherControlDataByName() As Dictionary(Of String, Object)
        Dim dictData As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each oItem In GetItems(Controls)
            If IsNotEmpty(oItem.ControlName) Then dictData(oItem.ControlName) = oItem.Data
        Next
        Return dictData
    End Function

    ''' <summary>Data of the control of that name, else the value the form's controls hold for that field.</summary>
    Public Function GetFieldData(strNameOrFieldID As String) As Object
        Dim oControl As ICustomFormControl = TryCast(TryGetControl(strNameOrFieldID), ICustomFormControl)
        If oControl IsNot Nothing Then Return oControl.Data
        For Each oFieldData In clDataBlock.GatherControlDataForUpdate(Controls)
            If oFieldData.FieldID = strNameOrFieldID Then Return oFieldData.Value
        Next
        Return DataBlock.GetFieldData(strNameOrFieldID)
    End Function

    Public Sub SetFieldData(oFieldData As clRowData.clFieldData)
        SetFieldData({oFieldData})
    End Sub

    ''' <summary>Writes the values into the data block and into each control that shows the field.</summary>
    Public Sub SetFieldData(arrFieldData As IEnumerable(Of clRowData.clFieldData))
        For Each oFieldData In arrFieldData
            DataBlock.SetFieldData(oFieldData)
            For Each oItem In GetItems(Controls)
                If oItem.Extension.GetFieldIDSet() = oFieldData.FieldID OrElse oItem.Extension.GetFieldIDGet() = oFieldData.FieldID Then
                    oItem.Data = oFieldData.Value
                End If
            Next
        Next
        SetDirty(Me, Nothing)
    End Sub

    Public Sub SetToolTipText(oControl As Control, strText As String, oIcon As Object)
        moToolTip.ToolTipIcon = If(TypeOf oIcon Is ToolTipIcon, CType(oIcon, ToolTipIcon), ToolTipIcon.None)
        moToolTip.SetToolTip(oControl, strText)
    End Sub

    Public ReadOnly Property ToolTipControl As ToolTip
        Get
            Return moToolTip
        End Get
    End Property

    Public Sub ShowToolTip(oControl As Control, strText As String, nIcon As ToolTipIcon)
        ShowToolTipEx(nIcon, oControl, strText, 8, 8, False)
    End Sub

    ''' <summary>Shows the tip at the position within oControl; bStay keeps it until RemoveToolTipEx.</summary>
    Public Sub ShowToolTipEx(nIcon As ToolTipIcon, oControl As Control, strText As String, nX As Integer, nY As Integer, bStay As Boolean)
        If oControl Is Nothing OrElse String.IsNullOrEmpty(strText) Then Return
        moToolTip.ToolTipIcon = nIcon
        If bStay Then moToolTip.Show(strText, oControl, nX, nY) Else moToolTip.Show(strText, oControl, nX, nY, 5000)
    End Sub

    Public Sub RemoveToolTipEx(oControl As Control)
        If oControl IsNot Nothing Then moToolTip.Hide(oControl)
    End Sub

    Public Shared Function GetDefaultComboBoxItemHeight() As Integer
        If gm_nComboBoxItemHeight = 0 Then
            Using oCombo As New ComboBox
                gm_nComboBoxItemHeight = oCombo.PreferredHeight
            End Using
        End If
        Return gm_nComboBoxItemHeight
    End Function

    Public ReadOnly Property DataExplorer As ucDataExplorer
        Get
            Dim oExplorer As ucDataExplorer = TryCast(FindAncestor(Me, GetType(ucDataExplorer)), ucDataExplorer)
            If oExplorer Is Nothing AndAlso TypeOf ParentForm Is frmDataExplorerForm Then oExplorer = DirectCast(ParentForm, frmDataExplorerForm).DataExplorer
            Return oExplorer
        End Get
    End Property

#End Region

#Region "Fill and save"

    Public ReadOnly Property FillBase As clRowIdentifier
        Get
            Return moFillBase
        End Get
    End Property

    Public ReadOnly Property IsDirty As Boolean
        Get
            Return mbDirty
        End Get
    End Property

    Public Sub SetDirty(oSender As Object, oData As Object)
        mbDirty = True
        RaiseChanged(oSender, oData)
    End Sub

    ''' <summary>
    ''' Fills the controls from the row of oIdentifier, then the named controls from oControlData,
    ''' and runs the script's Form_AfterFill.
    ''' </summary>
    Public Sub Fill(nMode As clDataBlock.enFillMode)
        Fill(nMode, CType(Nothing, clRowIdentifier))
    End Sub

    Public Sub Fill(nMode As clDataBlock.enFillMode, oIdentifier As clRowIdentifier, Optional oControlData As Dictionary(Of String, Object) = Nothing) Implements clDataBlock.IFillable.Fill
        Using moSuppressChangedEvent.Lock
            If oIdentifier IsNot Nothing Then
                moFillBase = oIdentifier
                Dim oRow As clRowData = DataBlock.GetRow(oIdentifier, False)
                IsNewRecord = oRow IsNot Nothing AndAlso oRow.Status = clRowData.enRowStatus.enPreparedForAdding
            End If
            DataBlock.FillControls(Controls, nMode, oIdentifier)
            If oControlData IsNot Nothing Then
                For Each kvp In oControlData
                    Dim oItem As ICustomFormControl = TryCast(TryGetControl(kvp.Key), ICustomFormControl)
                    If oItem IsNot Nothing Then oItem.Data = kvp.Value
                Next
            End If
            mbDirty = False
        End Using
        ExecuteAction(Me, "Form", enControlEvent.enOnAfterFillForm, oIdentifier)
    End Sub

    Public Sub Fill(nMode As clDataBlock.enFillMode, oRow As clRowData, Optional oControlData As Dictionary(Of String, Object) = Nothing)
        Fill(nMode, oRow?.Identifier, oControlData)
    End Sub

    Public Sub Clear()
        Using moSuppressChangedEvent.Lock
            DataBlock.ClearControls(Controls)
        End Using
        moFillBase = Nothing
        IsNewRecord = False
        mbDirty = False
    End Sub

    ''' <summary>Runs the script's Form_Save.</summary>
    Public Sub NotifySave()
        ExecuteAction(Me, "Form", enControlEvent.enOnSave, moFillBase)
    End Sub

    ''' <summary>
    ''' Saves the controls' data to the row of oIdentifier (else the filled row) and returns the
    ''' saved row's identifier.
    ''' </summary>
    Public Function InvokeSave(Optional oIdentifier As clRowIdentifier = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing) As clRowIdentifier
        NotifySave()
        If oIdentifier Is Nothing Then oIdentifier = moFillBase
        If oIdentifier Is Nothing Then Return Nothing
        moFillBase = DataBlock.SaveForms({Me}, oIdentifier, Nothing, False, oSaveSession)
        IsNewRecord = False
        mbDirty = False
        Return moFillBase
    End Function

    ''' <summary>
    ''' Asks before a close: a control whose validation error prevents saving throws a
    ''' ControlValidationException, and the script's Form_Closing may refuse by returning False.
    ''' </summary>
    Public Function NotifyClose() As Boolean
        If CloseNotified Then Return True
        For Each oItem In GetItems(Controls)
            Dim oValidating As ICustomFormValidatingControl = TryCast(oItem, ICustomFormValidatingControl)
            If oValidating Is Nothing Then Continue For
            Dim strError As String = oValidating.GetValidationError()
            Dim nPrevents As enOnOffDefault = oValidating.ValidationErrorPreventsSave
            If nPrevents = enOnOffDefault.Default Then nPrevents = If(Settings.DBProps.ValidationErrorsPreventSave.Value, enOnOffDefault.On, enOnOffDefault.Off)
            If IsNotEmpty(strError) AndAlso nPrevents = enOnOffDefault.On Then Throw New ControlValidationException(strError)
        Next
        Dim oResult As Object = If(moScript IsNot Nothing AndAlso moScript.FunctionExists("Form_Closing"), moScript.Run("Form_Closing"), Nothing)
        CloseNotified = oResult Is Nothing OrElse MakeBool(oResult)
        Return CloseNotified
    End Function

    Public Sub NotifyMultirowAction(lEvent As enControlEvent, oData As Object)
        ExecuteAction(Me, "Form", lEvent, oData)
    End Sub

#End Region

#Region "Script"

    ''' <summary>Script method of an event: Form_AfterFill, Form_Save, Form_MultirowSelectRow ...</summary>
    Public Shared Function GetFunctionName(strControlName As String, lEvent As enControlEvent) As String
        Dim strEvent As String = lEvent.ToString().Substring(2)
        If strEvent.StartsWith("On") Then strEvent = strEvent.Substring(2)
        If strEvent.EndsWith("Form") Then strEvent = strEvent.Substring(0, strEvent.Length - 4)
        Return strControlName & "_" & strEvent
    End Function

    ''' <summary>Runs the script's method for the event, with oArg if the method takes one.</summary>
    Public Function ExecuteAction(Sender As Object, strControlName As String, lEvent As enControlEvent, oArg As Object) As Object
        If moScript Is Nothing Then Return Nothing
        Dim oMethod As MethodInfo = moScript.GetType().GetMethod(GetFunctionName(strControlName, lEvent), BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Public)
        If oMethod Is Nothing Then Return Nothing
        Dim arrArgs As Object() = {Sender, oArg}.Skip(2 - Math.Min(2, oMethod.GetParameters().Length)).ToArray()
        Return moScript.RunMethod(InternalGetDataBlock(), oMethod, arrArgs)
    End Function

    ''' <summary>
    ''' Runs the script's method strProcedure; a form without it raises Action for its host.
    ''' </summary>
    Public Function ExecuteAction(strProcedure As String, ParamArray arrParameters() As Object) As Object
        If moScript IsNot Nothing AndAlso moScript.FunctionExists(strProcedure) Then
            Return moScript.Run(strProcedure, arrParameters)
        End If
        RaiseEvent Action(Me, New ActionEventArgs(strProcedure, arrParameters))
        Return Nothing
    End Function

#End Region

End Class

' Hosts a custom form as an HTML document inside a WebBrowser and lets that page's script drive
' the form. LoadXML resolves the form text, exposes the control to the page as its scripting
' object and assigns the text as the document. Fill, NotifySave and the Data setter then call
' named script functions through ExecuteAction, passing the row identifier kept from the last
' Fill. The Navigating handler confines the browser to about: pages. The data block comes from the
' control itself, its top-level managed form or its parent managed control.
Imports System.ComponentModel

''' <summary>
''' COM visibility is required because LoadXML sets the control as ObjectForScripting, which lets
''' page script reach the public members such as RaiseCallBack.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
Public Class ucWebform
    Inherits WebBrowser
    Implements clDataBlock.IFillable
    Implements IEAChanged
    Implements ICustomFormControl


    Private mDataBlock As clDataBlock
    ''' <summary>
    ''' Every constructor sets this to True, and InternalGetDataBlock returns Nothing while it is
    ''' False.
    ''' </summary>
    Private mbInitialized As Boolean = False

    Private moExtension As New clCustomFormControlExtension(Me)

    Public ReadOnly Property Extension As clCustomFormControlExtension Implements ICustomFormControl.Extension
        Get
            Return moExtension
        End Get
    End Property

    Public ReadOnly Property DocumentLoaded() As Boolean
        Get
            Return Document IsNot Nothing
        End Get
    End Property

    Public Property Data As Object Implements ICustomFormControl.Data
        Get
            Return Nothing
        End Get
        Set(ByVal Value As Object)
            ' The setter loads the document if needed, reads the field id from the extension and
            ' looks it up in FieldMap. It then takes that table's relevant join and reads the
            ' joined row from the data block. If IsValidIdentifier accepts that row, it fills the
            ' form from it. Nothing happens when the field is empty or unmapped, or when no join
            ' applies.
            Dim oNewRow As New clRowData
            Dim o As clRowIdentifier

            If Not DocumentLoaded Then
                Init()
            End If

            Dim Field = moExtension.GetFieldIDGet()

            If Not String.IsNullOrEmpty(Field) AndAlso FieldMap.ContainsKey(Field) Then
                Dim entry = FieldMap.Item(Field)
                Dim join As JoinMapEntry = entry.Table.GetRelevantJoin(entry)
                If join IsNot Nothing Then
                    o = join.GetIdentifier(DataBlock.GetRow(entry.Table))
                    oNewRow = DataBlock.GetRow(o, False)
                    ' An empty joined row is marked Ready before it is validated and filled.
                    If oNewRow.Status = clRowData.enRowStatus.enEmpty Then
                        oNewRow.Status = clRowData.enRowStatus.enReady
                    End If
                    If IsValidIdentifier(oNewRow) Then
                        Fill(clDataBlock.enFillMode.enFillFields, oNewRow)
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing is loaded while CustomForm is unset, and no special form is requested.
    ''' </summary>
    Public Sub Init()
        If CustomForm IsNot Nothing Then
            LoadXML(DataBlock, CustomForm, Nothing)
        End If
    End Sub

    Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
        Get
            Return "WebForm"
        End Get
    End Property
    Public Property ControlName As String Implements ICustomFormControl.ControlName
        Get
            Return Extension.Name
        End Get
        Set(value As String)
            Extension.Name = value
        End Set
    End Property

    Public Sub SetFocus() Implements ICustomFormControl.SetFocus
        Focus()
    End Sub

    Private _CustomForm As String
    Public Property CustomForm As String
        Get
            Return _CustomForm
        End Get
        Set(value As String)
            _CustomForm = value
        End Set
    End Property

<Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Initialized As Boolean
        <DebuggerStepThrough()>
        Get
            Return mbInitialized
        End Get
        <DebuggerStepThrough()>
        Set(ByVal Value As Boolean)
            mbInitialized = Value
        End Set
    End Property

    ''' <summary>
    ''' The lookup order is the explicitly set block, then the top-level frmManagedForm, then a
    ''' parent ucManagedControl. The result is Nothing when none applies or the control is not
    ''' initialized.
    ''' </summary>
    Protected Overridable ReadOnly Property InternalGetDataBlock() As clDataBlock
        Get
            If Initialized Then
                If mDataBlock IsNot Nothing Then
                    Return mDataBlock
                ElseIf TypeOf TopLevelControl Is frmManagedForm Then
                    Return CType(TopLevelControl, frmManagedForm).DataBlock
                ElseIf TypeOf Parent Is ucManagedControl Then
                    Return CType(Parent, ucManagedControl).DataBlock
                End If
            End If
            Return Nothing
        End Get
    End Property
<Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property DataBlock() As clDataBlock
        <DebuggerStepThrough()>
        Get
            Dim oDataBlock As clDataBlock = InternalGetDataBlock

            If Initialized AndAlso oDataBlock Is Nothing Then
                Return Nothing
            Else
                Return oDataBlock
            End If
        End Get
        <DebuggerStepThrough()>
        Set(ByVal Value As clDataBlock)
            ' In design mode the assignment is dropped, so the control keeps resolving its block
            ' through its form or parent.
            If Not ucManagedControl.InDesignMode Then
                mDataBlock = Value
            End If
        End Set
    End Property

#Region "General functionality"
    Public Sub New()
        Initialized = True
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        DataBlock = oDataBlock
        Initialized = True
    End Sub

    Public Sub New(oDataBlock As clDataBlock, strName As String)
        Me.New(oDataBlock)
        Name = strName
    End Sub

    ''' <summary>
    ''' The form name also becomes the control's Name through the two-argument constructor before
    ''' the form is loaded.
    ''' </summary>
    Public Shared Function Factory(oDataBlock As clDataBlock, strCustomForm As String) As ucWebform
        Dim wbr As New ucWebform(oDataBlock, strCustomForm)
        wbr.LoadXML(GetCustomForm(oDataBlock, strCustomForm))
        Return wbr
    End Function

#End Region

    ''' <summary>
    ''' Holds the identifier from the most recent Fill. It is the only argument passed to each
    ''' script run through ExecuteAction(Sender, ...) and is Nothing until Fill is first called.
    ''' </summary>
    Private moFillBase As clRowIdentifier = Nothing
    Public Sub Fill(ByVal nMode As clDataBlock.enFillMode, ByVal oIdentifier As clRowIdentifier, Optional ByVal oControlData As System.Collections.Generic.Dictionary(Of String, Object) = Nothing) Implements clDataBlock.IFillable.Fill
        ' The identifier is stored before the document is loaded and the script is called, so the
        ' after-fill script receives the current row. The fill mode and control data are not
        ' passed on.
        moFillBase = oIdentifier
        If Not DocumentLoaded Then Init()
        ExecuteAction(Me, "Form", ucCustomForm.enControlEvent.enOnAfterFillForm)
    End Sub

    Public Function LoadXML(oDataBlock As clDataBlock, strCustomFormName As String, strSpecialForm As String) As Boolean
        Return LoadXML(GetCustomForm(oDataBlock, strCustomFormName, False, strSpecialForm))
    End Function

    Public Function LoadXML(oCFInfo As clCustomForm.clCustomFormInfo) As Boolean
        Return LoadXML(oCFInfo.XML, oCFInfo.RealName)
    End Function

    Public Function LoadXML(strXml As String, strCustomFormName As String) As Boolean
        Using New clTracer("ucWebForm.LoadXml", strCustomFormName, "")
            CustomForm = strCustomFormName
            ' Script errors are hidden from the user, and scroll bars are turned off.
            Me.ScriptErrorsSuppressed = True
            Me.ScrollBarsEnabled = False
            ObjectForScripting = Me 'Damit sein Public Scriptbar wird
            ' Assigning DocumentText makes the browser pass through about:blank, which the
            ' Navigating handler lets through.
            DocumentText = strXml
            Return True
        End Using
    End Function

#Region "Events"

    Public Event EA_KeyDown As IEAChanged.EA_KeyDownEventHandler Implements IEAChanged.EA_KeyDown
    Public Event EA_Changed As IEAChanged.EA_ChangedEventHandler Implements IEAChanged.EA_Changed
    Public Delegate Sub CallBackEventHandler(Data As Object)
    Public Event CallBack As CallBackEventHandler
#End Region

    Private Sub ucWebform_Navigating(sender As Object, e As WebBrowserNavigatingEventArgs) Handles Me.Navigating
        If e.Url.AbsolutePath.StartsWith("about:") OrElse e.Url.AbsolutePath = "blank" OrElse e.Url.AbsolutePath = "empty" Then
            e.Cancel = False
        Else
            e.Cancel = True
        End If
    End Sub

    Public Sub NotifySave()
        ExecuteAction(Me, "Form", ucCustomForm.enControlEvent.enOnSave)
    End Sub

    Public Function ExecuteAction(Sender As Object, strControlName As String, lEvent As ucCustomForm.enControlEvent) As Object
        Dim strMethod As String
        ' The script function name is built from the control name and the event by
        ' ucCustomForm.GetFunctionName.
        strMethod = ucCustomForm.GetFunctionName(strControlName, lEvent)
        Return ExecuteAction(strMethod, {moFillBase})
    End Function
    Public Function ExecuteAction(ByVal strProcedure As String, ByVal ParamArray Params() As Object) As Object
        ' With no document loaded, nothing is invoked and Nothing is returned. Otherwise
        ' InvokeScript returns whatever the script function returns.
        If Document IsNot Nothing Then
            Return Document.InvokeScript(strProcedure, Params)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Page script can call this through the scripting object to raise CallBack with any value for
    ''' the hosting code.
    ''' </summary>
    Public Sub RaiseCallBack(Data As Object)
        RaiseEvent CallBack(Data)
    End Sub

End Class

' A Windows Forms base control that finds its data block, pushes a read-only state down through
' its child controls by reflection, and relays key-down and change events from other IEAChanged
' objects. The data block comes from the control's own field, or else from the nearest
' IContextDataBlockProvider ancestor, or else from an enclosing frmManagedForm. None of these
' lookups run until Initialized is True. Setting ReadOnly calls the shared
' SetReadOnlyInCollection, which recurses into splitter panels and group boxes. Change payloads
' are turned into clRowData.clFieldData before EA_Changed is raised, unless moSuppressChangedEvent
' is locked.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Reflection

Public Class ucManagedControl
    Inherits System.Windows.Forms.UserControl
    Implements IEAChanged

    ''' <summary>
    ''' These are names of optional Boolean properties read by reflection on child controls. When
    ''' such a property is True, the child stays read-only or disabled even after the collection is
    ''' switched back to writable.
    ''' </summary>
    Friend Const cstr_AlwaysReadOnlyPropertyName = "AlwaysReadOnly"
    Friend Const cstr_AlwaysDisabledPropertyName = "AlwaysDisabled"

    Private mDataBlock As clDataBlock
    ''' <summary>
    ''' Zero means no id has been assigned yet; ObjectId fills it in on first read.
    ''' </summary>
    Private mnId As Long = 0
    Private mbInitialized As Boolean = False
    ''' <summary>
    ''' The flag is shared by every instance and starts as True, so the DataBlock setter ignores
    ''' assignments until some code sets InDesignMode to False.
    ''' </summary>
    Private Shared sbDesignMode As Boolean = True

    Public Event EA_KeyDown As IEAChanged.EA_KeyDownEventHandler Implements IEAChanged.EA_KeyDown
    Public Event EA_Changed As IEAChanged.EA_ChangedEventHandler Implements IEAChanged.EA_Changed

    ''' <summary>
    ''' This constructor leaves mDataBlock as Nothing, so InternalGetDataBlock falls back to
    ''' ancestors and forms.
    ''' </summary>
    Protected Sub New()
        DoubleBuffered = True
    End Sub

    Protected Sub New(DataBlock As clDataBlock)
        DoubleBuffered = True

        mDataBlock = DataBlock
    End Sub

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Shared Property InDesignMode As Boolean
        Get
            Return sbDesignMode
        End Get
        Set(value As Boolean)
            sbDesignMode = value
        End Set
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Initialized As Boolean
        Get
            Return mbInitialized
        End Get
        Set(value As Boolean)
            mbInitialized = value
        End Set
    End Property

    Public Shadows Property Enabled As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(value As Boolean)
            MyBase.Enabled = value
        End Set
    End Property

    Private mbReadOnly As Boolean = False

    ''' <summary>
    ''' The setter stores the flag and then pushes it to the direct child controls. The getter
    ''' returns only the stored flag, not the children's actual state.
    ''' </summary>
    Public Overridable Property [ReadOnly] As Boolean
        Get
            Return mbReadOnly
        End Get
        Set(value As Boolean)
            mbReadOnly = value
            SetReadOnlyInCollection(mbReadOnly, Controls)
        End Set
    End Property

    ''' <summary>
    ''' For each child, only the first matching mechanism is used: a ReadOnly property, then a
    ''' ReadOnlyMode property, then special handling for TabControl, ucSplitter and
    ''' ucCustomFormGroupBox, and finally Enabled. The method recurses only into splitter panels and
    ''' group boxes, so any other container is disabled as a whole. Special containers stay enabled,
    ''' so their children's own state decides what the user can do.
    ''' </summary>
    Public Shared Sub SetReadOnlyInCollection(bReadOnly As Boolean, Controls As Control.ControlCollection)
        If bReadOnly Then
            'Controls auf Read-Only setzen oder deaktivieren
            For Each ctrChild As Control In Controls
                Dim otChild As Type = ctrChild.GetType
                If otChild.GetProperty("ReadOnly") IsNot Nothing Then
                    otChild.GetProperty("ReadOnly").SetValue(ctrChild, bReadOnly)
                ElseIf otChild.GetProperty("ReadOnlyMode") IsNot Nothing Then
                    otChild.GetProperty("ReadOnlyMode").SetValue(ctrChild, bReadOnly)
                Else
                    If TypeOf ctrChild Is TabControl Then
                        ' The TabControl stays enabled so its tabs can still be switched.
                        ' ucDataPaneTab pages take the flag through their own ReadOnly, and all
                        ' other pages are disabled.
                        ctrChild.Enabled = True

                        Dim oTabControl As TabControl = CType(ctrChild, TabControl)
                        For Each oTabPage As TabPage In oTabControl.TabPages
                            If TypeOf oTabPage Is ucDataPane.ucDataPaneTab Then
                                CType(oTabPage, ucDataPane.ucDataPaneTab).ReadOnly = bReadOnly
                            Else
                                oTabPage.Enabled = False
                            End If
                        Next
                    ElseIf TypeOf ctrChild Is ucSplitter Then
                        ' The splitter handle stays usable in both modes; only the controls in the
                        ' two panels change.
                        CType(ctrChild, ucSplitter).Splitter.Enabled = True

                        SetReadOnlyInCollection(bReadOnly, CType(ctrChild, ucSplitter).Panel1.Controls)
                        SetReadOnlyInCollection(bReadOnly, CType(ctrChild, ucSplitter).Panel2.Controls)
                    ElseIf TypeOf ctrChild Is ucCustomFormGroupBox Then
                        ctrChild.Enabled = True

                        SetReadOnlyInCollection(bReadOnly, CType(ctrChild, ucCustomFormGroupBox).Controls)
                    Else
                        ' A child with no read-only property of its own can only be locked by
                        ' disabling it.
                        ctrChild.Enabled = False
                    End If
                End If
            Next
        Else
            'Controls auf write setzen oder aktivieren
            For Each ctrChild As Control In Controls
                Dim otChild As Type = ctrChild.GetType
                If otChild.GetProperty("ReadOnly") IsNot Nothing Then
                    Dim oProperty As PropertyInfo = otChild.GetProperty("ReadOnly")

                    Dim bAlwaysReadOnly As Boolean = False
                    If otChild.GetProperty(cstr_AlwaysReadOnlyPropertyName) IsNot Nothing Then
                        ' Reflection returns an Object, which MakeBool turns into the Boolean
                        ' flag.
                        bAlwaysReadOnly = MakeBool(otChild.GetProperty(cstr_AlwaysReadOnlyPropertyName).GetValue(ctrChild))
                    End If
                    ' bReadOnly is False in this branch, so the If yields bAlwaysReadOnly. For
                    ' example, a child whose AlwaysReadOnly is True is set to ReadOnly = True here
                    ' and stays locked.
                    oProperty.SetValue(ctrChild, If(bReadOnly, True, bAlwaysReadOnly))
                ElseIf otChild.GetProperty("ReadOnlyMode") IsNot Nothing Then
                    ' ReadOnlyMode receives the flag directly; AlwaysReadOnly is not consulted for
                    ' this kind of child.
                    otChild.GetProperty("ReadOnlyMode").SetValue(ctrChild, bReadOnly)
                Else
                    If TypeOf ctrChild Is TabControl Then
                        ctrChild.Enabled = True

                        Dim oTabControl As TabControl = CType(ctrChild, TabControl)
                        For Each oTabPage As TabPage In oTabControl.TabPages
                            If TypeOf oTabPage Is ucDataPane.ucDataPaneTab Then
                                CType(oTabPage, ucDataPane.ucDataPaneTab).ReadOnly = bReadOnly
                            Else
                                oTabPage.Enabled = True
                            End If
                        Next
                    ElseIf TypeOf ctrChild Is ucSplitter Then
                        CType(ctrChild, ucSplitter).Splitter.Enabled = True

                        SetReadOnlyInCollection(bReadOnly, CType(ctrChild, ucSplitter).Panel1.Controls)
                        SetReadOnlyInCollection(bReadOnly, CType(ctrChild, ucSplitter).Panel2.Controls)
                    ElseIf TypeOf ctrChild Is ucCustomFormGroupBox Then
                        ctrChild.Enabled = True

                        SetReadOnlyInCollection(bReadOnly, CType(ctrChild, ucCustomFormGroupBox).Controls)
                    Else
                        Dim bAlwaysDisabled As Boolean = False
                        If otChild.GetProperty(cstr_AlwaysDisabledPropertyName) IsNot Nothing Then
                            bAlwaysDisabled = MakeBool(otChild.GetProperty(cstr_AlwaysDisabledPropertyName).GetValue(ctrChild))
                        End If
                        ' Xor True is the same as Not. AlwaysDisabled = True gives Enabled =
                        ' False; a missing or False property gives Enabled = True.
                        ctrChild.Enabled = bAlwaysDisabled Xor True
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The lookup order is the explicit block, then the nearest IContextDataBlockProvider found by
    ''' FindAncestor from Parent (with 100 passed), then the top-level form, then the parent form.
    ''' Before Initialized is True, it returns Nothing even if a block was assigned.
    ''' </summary>
    Protected Overridable ReadOnly Property InternalGetDataBlock As clDataBlock
        Get
            If Initialized Then
                If mDataBlock IsNot Nothing Then
                    Return mDataBlock
                Else
                    Dim oProvider As IContextDataBlockProvider = FindAncestor(Of IContextDataBlockProvider)(Parent, 100)
                    If oProvider IsNot Nothing AndAlso oProvider.DataBlock IsNot Nothing Then
                        Return oProvider.DataBlock
                    Else
                        ' TopLevelControl is checked before ParentForm, so when both are
                        ' frmManagedForm instances but different ones, the outermost form's block
                        ' wins.
                        If TypeOf TopLevelControl Is frmManagedForm Then
                            Return CType(TopLevelControl, frmManagedForm).DataBlock
                        ElseIf TypeOf ParentForm Is frmManagedForm Then
                            Return CType(ParentForm, frmManagedForm).DataBlock
                        End If
                    End If
                End If
            End If
            Return Nothing
        End Get
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property DataBlock As clDataBlock
        Get
            ' The getter goes through the overridable InternalGetDataBlock, so subclasses that
            ' change how the block is found also change this property.
            Dim oDataBlock As clDataBlock = InternalGetDataBlock
            If Initialized AndAlso oDataBlock Is Nothing Then
                Return Nothing
            Else
                Return oDataBlock
            End If
        End Get
        Set(value As clDataBlock)
            ' While the shared InDesignMode is True (its starting value), an assigned block is
            ' silently dropped.
            If InDesignMode = False Then
                mDataBlock = value
            End If
        End Set
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ObjectId As Long
        Get
            ' The id is taken from GetNextId once, on first read, and cached, so later reads
            ' return the same value.
            If mnId = 0 Then
                mnId = GetNextId()
            End If
            Return mnId
        End Get
    End Property

    Public Sub LoadAsSubControl(ctrParent As Control, bFill As Boolean)
        LoadSubControlToControl(Me, ctrParent, bFill)
    End Sub

    Private mbDpiScalingDone As Boolean = False

    ''' <summary>
    ''' MinimumSize is rescaled through GetAutoScaled only on the first ScaleControl call for each
    ''' instance; later calls do base scaling only. The flag is set before the work is done. An
    ''' empty MinimumSize of 0,0 is left alone.
    ''' </summary>
    Protected Overrides Sub ScaleControl(factor As SizeF, specified As BoundsSpecified)
        If Not mbDpiScalingDone Then
            mbDpiScalingDone = True
            If Not MinimumSize.IsEmpty Then
                MinimumSize = GetAutoScaled(MinimumSize)
            End If
        End If
        MyBase.ScaleControl(factor, specified)
    End Sub

    Private Sub ucManagedControl_Enter(sender As Object, e As EventArgs) Handles Me.Enter
        Static sstr_PropertyNotSetInitialized As String =
            "Error: Property 'Initialized' has not been set in the constructor of " & Me.GetType().ToString &
                " after calling InitializeComponent()" & vbNewLine
        Static sstr_PropertyNotSetInitializedHelp As String =
            "Add the line 'Initialized = True' in the class constructor immediately after the call to InitializeComponent()" & vbNewLine &
            vbNewLine &
            "Example:" & vbNewLine &
            "   'This call is required by the Windows Form Designer." & vbNewLine &
            "   InitializeComponent()" & vbNewLine &
            "   Initialized = True" & vbNewLine &
            vbNewLine
    End Sub

    Public Sub RaiseKeyDown(eventSender As Object, eventArgs As KeyEventArgs)
        RaiseEvent EA_KeyDown(eventSender, eventArgs)
    End Sub


    ''' <summary>
    ''' While this lock is held, RaiseChanged drops every change notification.
    ''' </summary>
    Protected moSuppressChangedEvent As New clAutoLock

    ''' <summary>
    ''' A ucDataPane in read-only mode raises nothing. Any other payload is turned into clFieldData
    ''' as follows. A String is taken as a field name and reduced to its first two characters plus
    ''' "000", so "AB123" becomes "AB000", whose field and value are then looked up. An empty or
    ''' one-character string, or a missing data block, gives an empty clFieldData. A clRowIdentifier
    ''' gives its table's key field and its key. Any other object gives an empty clFieldData.
    ''' </summary>
    Public Sub RaiseChanged(sender As Object, data As Object)
        If moSuppressChangedEvent.IsLocked = False Then
            If TypeOf Me Is ucDataPane AndAlso DirectCast(Me, ucDataPane).ReadOnly Then
                Exit Sub
            End If
            If TypeOf data Is String Then
                Dim sName As String = MakeText(data)

                Dim fieldData As New clRowData.clFieldData

                If IsNotEmpty(sName) AndAlso sName.Length >= 2 Then
                    ' DataBlock resolves through the same InternalGetDataBlock, so this check
                    ' guards the GetFieldData call below.
                    If InternalGetDataBlock IsNot Nothing Then
                        sName = sName.Left(2) & "000"
                        fieldData = New clRowData.clFieldData(FieldMap(sName), DataBlock.GetFieldData(sName))
                    End If
                End If

                RaiseEvent EA_Changed(sender, fieldData)
            ElseIf TypeOf data Is clRowData.clFieldData Then
                RaiseEvent EA_Changed(sender, DirectCast(data, clRowData.clFieldData))
            ElseIf TypeOf data Is clRowIdentifier Then
                Dim oRowIdentifier As clRowIdentifier = DirectCast(data, clRowIdentifier)
                RaiseEvent EA_Changed(sender, New clRowData.clFieldData(oRowIdentifier.Table.KeyField, oRowIdentifier.Key))
            Else
                RaiseEvent EA_Changed(sender, New clRowData.clFieldData)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The lambda is kept so UnRegisterEvents can remove the same delegate instance; a newly built
    ''' lambda would not match. Only the delegate from the most recent RegisterEvents call is kept.
    ''' </summary>
    Dim ChangedHandler As IEAChanged.EA_ChangedEventHandler

    Public Sub RegisterEvents(oObject As IEAChanged)
        AddHandler oObject.EA_KeyDown, AddressOf RaiseKeyDown
        ChangedHandler = Sub(a0, a1) RaiseChanged(a0, a1)
        AddHandler oObject.EA_Changed, ChangedHandler
    End Sub

    Public Sub UnRegisterEvents(oObject As IEAChanged)
        ' AddressOf on the same method and target produces an equal delegate, so the key-down
        ' handler can be removed without storing it.
        RemoveHandler oObject.EA_KeyDown, AddressOf RaiseKeyDown
        RemoveHandler oObject.EA_Changed, ChangedHandler
    End Sub

#Region "ParentFinder"

    ''' <summary>
    ''' Walks up the Parent chain and returns the nearest ucCustomForm. It returns Nothing if there
    ''' is none, including when the control has no parent.
    ''' </summary>
    Public Function FindParentCustomForm() As ucCustomForm
        Dim ctrParent As Control = Parent

        Do While ctrParent IsNot Nothing
            If TypeOf (ctrParent) Is ucCustomForm Then
                Return CType(ctrParent, ucCustomForm)
            End If
            ctrParent = ctrParent.Parent
        Loop

        Return Nothing
    End Function

    ''' <summary>
    ''' Works the same way as FindParentCustomForm, but stops at the nearest frmDataPaneStack.
    ''' </summary>
    Public Function FindParentDataPaneStack() As frmDataPaneStack
        Dim ctrParent As Control = Parent

        Do While ctrParent IsNot Nothing
            If TypeOf (ctrParent) Is frmDataPaneStack Then
                Return CType(ctrParent, frmDataPaneStack)
            End If
            ctrParent = ctrParent.Parent
        Loop

        Return Nothing
    End Function

#End Region

End Class

' Hosts a form designer rooted at frmManagedForm and swaps the container's name creation,
' serialization and undo services for the local classes below. The constructor registers the
' component serialization service before the designer serialization service, which looks it up
' from the same container on every call. The undo manager keeps finished units in its own undo and
' redo stacks and raises StackChanged, which the surface relays as UndoStackChanged. The name
' service numbers new components by type, and the serialization service stores only controls.
Imports System.ComponentModel.Design

Public Class clCustomFormDesignerSurface
    Inherits System.ComponentModel.Design.DesignSurface

    Public Shadows WithEvents UndoEngine As clCustomFormDesignerUndoManager
    Public Event UndoStackChanged()

    Public Sub New()
        ' Passing the root type makes the base surface create and load a root component of that
        ' type while it is being constructed.
        MyBase.New(GetType(frmManagedForm))

        'Need to set base name service to ours to control object naming
        Dim mCustomNameService As New clCustomFormDesignerNameService
        If mCustomNameService IsNot Nothing Then
            ' Each service type is removed before it is added because ServiceContainer.AddService
            ' throws when a service of that type is already registered.
            Me.ServiceContainer.RemoveService(GetType(System.ComponentModel.Design.Serialization.INameCreationService), False)
            Me.ServiceContainer.AddService(GetType(System.ComponentModel.Design.Serialization.INameCreationService), mCustomNameService)
        End If

        'Setup Serialization Services needed to deserialize controls
        'and for DesignForm interface to access deserialization
        '-----------------------------------------------------------
        Dim mCustomDesignerSerializationService As New System.ComponentModel.Design.Serialization.CodeDomComponentSerializationService(MyBase.ServiceContainer)
        If mCustomDesignerSerializationService IsNot Nothing Then
            Me.ServiceContainer.RemoveService(GetType(System.ComponentModel.Design.Serialization.ComponentSerializationService), False)
            Me.ServiceContainer.AddService(GetType(System.ComponentModel.Design.Serialization.ComponentSerializationService), mCustomDesignerSerializationService)
        End If

        ' Serialize and Deserialize fetch the ComponentSerializationService from this container at
        ' call time, so the instance registered just above is the one they use.
        Dim mIDesignerSerializationService As New clCustomFormDesignerSerializationService(MyBase.ServiceContainer)
        If mIDesignerSerializationService IsNot Nothing Then
            Me.ServiceContainer.RemoveService(GetType(System.ComponentModel.Design.Serialization.IDesignerSerializationService), False)
            Me.ServiceContainer.AddService(GetType(System.ComponentModel.Design.Serialization.IDesignerSerializationService), mIDesignerSerializationService)
        End If


        'Replace Undo engine with our own class that allows selective undo
        UndoEngine = New clCustomFormDesignerUndoManager(MyBase.ServiceContainer)
        ' While Enabled is False the base engine records no undo units, so nothing reaches
        ' AddUndoUnit until a caller turns it on.
        UndoEngine.Enabled = False
        If UndoEngine IsNot Nothing Then
            Me.ServiceContainer.RemoveService(GetType(System.ComponentModel.Design.UndoEngine), False)
            ' Registering under the base UndoEngine type means anything that asks the container
            ' for an UndoEngine gets this subclass.
            Me.ServiceContainer.AddService(GetType(System.ComponentModel.Design.UndoEngine), UndoEngine)
        End If
    End Sub

    Protected Overrides Function CreateDesigner(ByVal component As System.ComponentModel.IComponent, ByVal rootDesigner As Boolean) As System.ComponentModel.Design.IDesigner
        Dim designer As System.ComponentModel.Design.IDesigner = MyBase.CreateDesigner(component, rootDesigner)

        ' If the base surface yields no designer for a ucDataGridView, a plain ControlDesigner is
        ' supplied so the control can still be hosted on the surface.
        If designer Is Nothing AndAlso TypeOf component Is ucDataGridView Then designer = New System.Windows.Forms.Design.ControlDesigner()

        Return designer
    End Function

    ''' <summary>
    ''' Forwards the manager's notification so listeners only need to subscribe to the surface.
    ''' </summary>
    Private Sub UndoEngine_StackChanged() Handles UndoEngine.StackChanged
        RaiseEvent UndoStackChanged()
    End Sub

End Class

Public Class clCustomFormDesignerUndoManager
    Inherits System.ComponentModel.Design.UndoEngine

    Dim _Name_ As String = "UndoEngineExt"
    Public Event StackChanged()

    'Store Undo and Redo objects for object recall
    Dim undoStack As Stack(Of UndoUnit) = New Stack(Of UndoUnit)
    ''' <summary>
    ''' AddUndoUnit pushes only onto undoStack; redoStack changes only through Undo and Redo moving
    ''' units across.
    ''' </summary>
    Dim redoStack As Stack(Of UndoUnit) = New Stack(Of UndoUnit)

    Public Sub New(ByVal provider As System.IServiceProvider)
        MyBase.new(provider)
    End Sub

    Public ReadOnly Property EnableUndo() As Boolean
        Get
            Return (undoStack.Count > 0)
        End Get
    End Property

    Public ReadOnly Property EnableRedo() As Boolean
        Get
            Return (redoStack.Count > 0)
        End Get
    End Property

    ''' <summary>
    ''' The unit is popped before it is reverted, so if unit.Undo throws, the swallowed exception
    ''' leaves that unit in neither stack.
    ''' </summary>
    Public Overloads Sub Undo()
        If undoStack.Count > 0 Then
            Try
                Dim unit As UndoUnit = undoStack.Pop
                unit.Undo()
                redoStack.Push(unit)
            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try
        End If
    End Sub


    Public Overloads Sub Redo()
        If redoStack.Count > 0 Then
            Try
                Dim unit As UndoUnit = redoStack.Pop
                ' UndoUnit.Undo alternates between undoing and redoing its recorded changes, so
                ' calling it again on a unit that was undone reapplies it.
                unit.Undo()
                undoStack.Push(unit)
            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The base engine hands each completed unit here; pushing it without calling MyBase keeps the
    ''' history in this class's stacks and raises StackChanged.
    ''' </summary>
    Protected Overrides Sub AddUndoUnit(ByVal unit As UndoUnit)
        undoStack.Push(unit)
        RaiseEvent StackChanged()
    End Sub

End Class

'Handles Creating names for newly created Controls (To match the ones saved in designer.vb)
'-------------------------------------------------------------------------------------------

Friend Class clCustomFormDesignerNameService
    Implements System.ComponentModel.Design.Serialization.INameCreationService

    ''' <summary>
    ''' Only components whose exact type matches are counted, and their numeric suffixes give min
    ''' and max. With Button2 and Button3 present, min is 2, so Button1 is returned; with Button1
    ''' and Button3, min is 1 and max is 3, giving Button4. With no components of the type, the
    ''' result is Button1, and a null container yields an empty string.
    ''' </summary>
    Public Function CreateName(ByVal container As System.ComponentModel.IContainer, ByVal type As System.Type) As String Implements System.ComponentModel.Design.Serialization.INameCreationService.CreateName
        If container Is Nothing Then Return String.Empty

        Dim components As System.ComponentModel.ComponentCollection = container.Components

        Dim min As Int32 = Int32.MaxValue
        Dim max As Int32 = Int32.MinValue
        Dim count As Int32 = 0
        For i As Int32 = 0 To components.Count - 1
            Dim comp As System.ComponentModel.Component = TryCast(components(i), System.ComponentModel.Component)
            If comp.GetType Is type Then
                count += 1

                Dim suffix As Int32 = 0
                Dim temp As String = comp.Site.Name


                ' A name with no digits after the type name, such as "Button" or "ButtonOk", makes
                ' Int32.Parse throw. It still counts toward count but leaves min and max
                ' untouched. If every match is like that, min stays Int32.MaxValue and the name
                ' uses MaxValue - 1.
                If temp.StartsWith(type.Name) Then
                    Try
                        suffix = Int32.Parse(temp.Substring(type.Name.Length))
                        If suffix < min Then min = suffix
                        If suffix > max Then max = suffix
                    Catch ex As Exception
                        SilentlyIgnoreException(ex)
                    End Try
                End If
            End If
        Next

        If count = 0 Then Return String.Format("{0}1", type.Name)

        If min > 1 Then
            Return String.Format("{0}{1}", type.Name, (min - 1))
        End If
        Return String.Format("{0}{1}", type.Name, max + 1)
    End Function

    ''' <summary>
    ''' Any non-empty name whose first character is a letter passes; later characters are not
    ''' checked.
    ''' </summary>
    Public Function IsValidName(ByVal name As String) As Boolean Implements System.ComponentModel.Design.Serialization.INameCreationService.IsValidName
        If String.IsNullOrEmpty(name) Then Return False
        If Not Char.IsLetter(name, 0) Then Return False
        If name.StartsWith("_"c) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' The designer calls this to reject a name, so an invalid one surfaces as an ArgumentException
    ''' carrying that name.
    ''' </summary>
    Public Sub ValidateName(ByVal name As String) Implements System.ComponentModel.Design.Serialization.INameCreationService.ValidateName
        ' call IsValidName to validate the name
        ' throw an exception if the name is not valid
        If Not IsValidName(name) Then
            Throw New ArgumentException(" - Exception: Invalid name: " & name)
        End If
    End Sub

End Class

Friend Class clCustomFormDesignerSerializationService
    Implements System.ComponentModel.Design.Serialization.IDesignerSerializationService

    ''' <summary>
    ''' This is the surface's service container, from which both methods resolve the component
    ''' serialization service on each call.
    ''' </summary>
    Private _serviceProvider As System.IServiceProvider

    Sub New(ByVal serviceProvider As System.IServiceProvider)
        _serviceProvider = serviceProvider
    End Sub


    Function Deserialize(ByVal serializationData As Object) As System.Collections.ICollection Implements System.ComponentModel.Design.Serialization.IDesignerSerializationService.Deserialize
        ' Input that is not a SerializationStore yields an empty array rather than an error.
        Dim store As System.ComponentModel.Design.Serialization.SerializationStore = TryCast(serializationData, System.ComponentModel.Design.Serialization.SerializationStore)
        If store IsNot Nothing Then
            Dim serializer As System.ComponentModel.Design.Serialization.ComponentSerializationService = TryCast(_serviceProvider.GetService(GetType(System.ComponentModel.Design.Serialization.ComponentSerializationService)), System.ComponentModel.Design.Serialization.ComponentSerializationService)
            Return serializer.Deserialize(store)
        End If

        Return New Object() {}

    End Function

    Function Serialize(ByVal objects As System.Collections.ICollection) As Object Implements System.ComponentModel.Design.Serialization.IDesignerSerializationService.Serialize
        Dim serializer As System.ComponentModel.Design.Serialization.ComponentSerializationService = _serviceProvider.GetService(GetType(System.ComponentModel.Design.Serialization.ComponentSerializationService))


        Using store As System.ComponentModel.Design.Serialization.SerializationStore = serializer.CreateStore
            ' Only Control instances are written to the store; other components in the collection
            ' are skipped without notice.
            For Each obj In objects
                If TypeOf obj Is System.Windows.Forms.Control Then
                    serializer.Serialize(store, obj)
                End If
            Next
            Return store
        End Using
    End Function


End Class

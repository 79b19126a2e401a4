' Gives three abstract bases the same checked-state behaviour: a plain object, a row identifier
' and a row object, all for mdColumnStyle.ICheckableNotifyRow. Each keeps the flag in a private
' mbChecked. Setting Checked raises PropertyChanged named "Checked" only on a real change.
' SetCheckedWithoutEvent writes the field without raising anything.
Imports System.ComponentModel

Public MustInherit Class clCheckableNotifyRow
    Implements mdColumnStyle.ICheckableNotifyRow

    ''' <summary>
    ''' Private under the name CheckedChanged, but it implements
    ''' INotifyPropertyChanged.PropertyChanged, so listeners subscribe through that interface.
    ''' </summary>
    Private Event CheckedChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private mbChecked As Boolean

    ''' <summary>
    ''' Skips the change check and the event, so bound listeners do not see this change.
    ''' </summary>
    Friend Sub SetCheckedWithoutEvent(bChecked As Boolean) Implements mdColumnStyle.ICheckableNotifyRow.SetCheckedWithoutEvent
        mbChecked = bChecked
    End Sub

    Public Property Checked As Boolean Implements mdColumnStyle.ICheckableRow.Checked
        Get
            Return mbChecked
        End Get
        Set(value As Boolean)
            ' Guards against repeat events: setting True twice raises one notification, and
            ' setting the current value raises none.
            If mbChecked <> value Then
                mbChecked = value
                RaiseEvent CheckedChanged(Me, New PropertyChangedEventArgs("Checked"))
            End If
        End Set
    End Property


End Class

''' <summary> Derives from clRowIdentifier, so this also works as rowIdentifier</summary>
Public MustInherit Class clCheckableNotifyRowIdentifier
    Inherits clRowIdentifier
    Implements mdColumnStyle.ICheckableNotifyRow

    ''' <summary>
    ''' Same private-event pattern as clCheckableNotifyRow, here on a class that can also serve as a
    ''' row identifier.
    ''' </summary>
    Private Event CheckedChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private mbChecked As Boolean

    Friend Sub SetCheckedWithoutEvent(bChecked As Boolean) Implements mdColumnStyle.ICheckableNotifyRow.SetCheckedWithoutEvent
        mbChecked = bChecked
    End Sub

    Public Property Checked As Boolean Implements mdColumnStyle.ICheckableRow.Checked
        Get
            Return mbChecked
        End Get
        Set(value As Boolean)
            If mbChecked <> value Then
                mbChecked = value
                RaiseEvent CheckedChanged(Me, New PropertyChangedEventArgs("Checked"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Key, owner and table entry go unchanged to clRowIdentifier; the checked flag starts False.
    ''' </summary>
    Public Sub New(strKey As String, strOwner As String, Table As mdFieldmap.TableMap.Entry)
        MyBase.New(strKey, strOwner, Table)
    End Sub

End Class
Public MustInherit Class clCheckableNotifyRowObjectsBase
    Inherits clRowObjectsBase
    Implements mdColumnStyle.ICheckableNotifyRow

    ''' <summary>
    ''' Same flag and event pattern again, on top of clRowObjectsBase so row objects can be checked
    ''' in a grid.
    ''' </summary>
    Private mbChecked As Boolean
    Private Event CheckedChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Friend Sub SetCheckedWithoutEvent(bChecked As Boolean) Implements mdColumnStyle.ICheckableNotifyRow.SetCheckedWithoutEvent
        mbChecked = bChecked
    End Sub

    Public Property Checked As Boolean Implements mdColumnStyle.ICheckableRow.Checked
        Get
            Return mbChecked
        End Get
        Set(value As Boolean)
            If mbChecked <> value Then
                mbChecked = value
                RaiseEvent CheckedChanged(Me, New PropertyChangedEventArgs("Checked"))
            End If
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub
    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    ''' <summary>
    ''' Passes the identifier to the base constructor, which receives the data block and identifier
    ''' unchanged.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oID As clRowIdentifier)
        MyBase.New(oDataBlock, oID)
    End Sub

End Class

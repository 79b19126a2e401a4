' Provides a generic collection of items tied to a data block, backed by a BindingList, with a
' provision-specific subtype and a late-bound script wrapper. Callers add items directly or
' through add_Special, which builds a new item of the element type and appends it. Indexing
' follows a 0 to myUBound scheme, so loops from myLBound to myUBound run zero times on an empty
' collection. clMyProvCollection can split its provisions into groups by ProvType.
' clMyCollectionScriptWrapper forwards every call to the wrapped collection by late binding, so
' the members it calls must exist on that object at run time.
Imports System.ComponentModel
Imports mimevel.common.Exceptions

Public Class clMyCollectionEnum
    Public Enum enItemType
        ITProvison = 0
        ITProvTransaction = 1
        ITContract = 2
        ''' <summary>
        ''' Members without an explicit value continue the numbering, so ITFondsTransaction is 3 and
        ''' ITSplitTransaction is 8.
        ''' </summary>
        ITFondsTransaction
        ITFondsCosts
        ITSollBuchung
        ITPromotion
        ITCarerTransaction
        ITSplitTransaction
    End Enum

End Class


Public Class clMyCollBase
    Inherits clManagedClass

    ''' <summary>
    ''' Erzeugt ein clMyColletionScriptWrapper Object
    ''' </summary>
    Function GetScriptWrapper() As clMyCollectionScriptWrapper
        ' The wrapper holds a reference to this instance, not a copy, so changes made through it
        ' act on this collection.
        Return New clMyCollectionScriptWrapper(Me)
    End Function

    Sub New(ByVal DataBlock As clDataBlock)
        MyBase.New(DataBlock)
    End Sub

End Class

Public Class clMyCollection(Of ItemType)
    Inherits clMyCollBase
    Implements IEnumerable(Of ItemType)

    ''' <summary>
    ''' Sole storage for the items; replacing it through the List setter swaps out the whole
    ''' contents that every other member reads.
    ''' </summary>
    Private mitem As New BindingList(Of ItemType)

    Sub New(ByVal DataBlock As clDataBlock)
        MyBase.New(DataBlock)
    End Sub

    Public Property List() As BindingList(Of ItemType)
        Get
            Return mitem
        End Get
        Set(ByVal value As BindingList(Of ItemType))
            mitem = value
        End Set
    End Property

    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return mitem.Count = 0
        End Get
    End Property

    ''' <summary>
    ''' Returns -1 when the collection is empty, so a loop from myLBound (0) to myUBound skips its
    ''' body; with 3 items it returns 2.
    ''' </summary>
    Public ReadOnly Property myUBound() As Integer
        Get
            If IsEmpty Then
                Return -1
            Else
                Return mitem.Count - 1
            End If
        End Get
    End Property

    Public ReadOnly Property myLBound() As Integer
        Get
            Return 0
        End Get
    End Property

    Public Sub Remove(ByVal it As Integer)
        mitem.RemoveAt(it)
    End Sub

    Public Sub Remove(ByVal itemdata As ItemType)
        mitem.Remove(itemdata)
    End Sub

    Public Sub Add(ByVal itemdata As ItemType)
        mitem.Add(itemdata)
    End Sub

    Public Sub AddRange(ByVal itemdata As IEnumerable(Of ItemType))
        ' Turns off list-change notifications while adding the items and turns them back on once
        ' every item has been added.
        mitem.RaiseListChangedEvents = False
        For Each oItem As ItemType In itemdata
            mitem.Add(oItem)
        Next
        mitem.RaiseListChangedEvents = True
    End Sub

    Default Public ReadOnly Property Item(ByVal litem As Integer) As ItemType
        Get
            ' An invalid index, such as 5 on a 3-item list, has its exception passed to
            ' SilentlyIgnoreException, and the property then returns Nothing, the default for
            ' ItemType.
            Try
                Return mitem(litem)
            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try
            Return Nothing
        End Get
    End Property

    Public Function add_Special() As ItemType
        Dim oItem As ItemType = Nothing
        ' clSplitTransaction is built with its parameterless constructor. Every other type is
        ' created through Activator, so it needs a constructor that accepts this DataBlock as its
        ' single argument.
        If GetType(ItemType) Is GetType(clSplitTransaction) Then
            oItem = DirectCast(CObj(New clSplitTransaction()), ItemType)
        Else
            oItem = DirectCast(Activator.CreateInstance(GetType(ItemType), New Object() {DataBlock}), ItemType)
        End If
        Add(oItem)
        Return oItem
    End Function

    Public Function Count() As Integer
        Return mitem.Count
    End Function

    Public Sub Merge(ByVal oMyCollection As clMyCollection(Of ItemType))
        Dim i As Object
        ' Walks the source by index and adds the same item references; an empty source gives the
        ' range 0 to -1 and adds nothing.
        For i = oMyCollection.myLBound To oMyCollection.myUBound
            Add(oMyCollection(CInt(i)))
        Next
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of ItemType) Implements IEnumerable(Of ItemType).GetEnumerator
        Return mitem.GetEnumerator()
    End Function

    Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

Public Class clMyProvCollection
    Inherits clMyCollection(Of clProvision)

    Sub New(ByVal DataBlock As clDataBlock)
        MyBase.New(DataBlock)
    End Sub

    ''' <summary>
    ''' liefert eine liste von Identifiern für allen enthalten Datensätze
    ''' </summary>
    Public Function GetIDs() As List(Of clRowIdentifier)
        Dim oResult As New List(Of clRowIdentifier)
        For Each oProv As clProvision In List
            ' Returns one identifier per provision, in list order, each pointing at the PV table.
            oResult.Add(New clRowIdentifier(oProv.lID, oProv.Owner, xtbl.PV.Table))
        Next
        Return oResult
    End Function

    ''' <summary>
    ''' Teilt die Collection in mehrere andere Collections, für jeden Provtype eine
    ''' </summary>
    ''' <param name="bOnlyGO">NUR GO Provisionen beachten</param>
    Public Function GetSplittedCollections(ByVal bOnlyGO As Boolean) As List(Of clMyProvCollection)
        Dim oCols As New Dictionary(Of String, clMyProvCollection)
        Dim oCollect As clMyProvCollection
        For Each oProv As clProvision In List
            ' When bOnlyGO is True, provisions whose Go is false are skipped.
            If bOnlyGO = False OrElse oProv.Go Then
                ' Groups by ProvType. For example, types A, B, A give two collections, holding 2
                ' items and 1 item.
                If oCols.ContainsKey(oProv.ProvType) Then
                    oCollect = oCols.Item(oProv.ProvType)
                Else
                    oCollect = New clMyProvCollection(Me.DataBlock)
                    oCols.Add(oProv.ProvType, oCollect)
                End If
                oCollect.Add(oProv)
            End If
        Next
        Dim output As New List(Of clMyProvCollection)
        output.AddRange(oCols.Values)
        Return output
    End Function
End Class


''' <summary>
''' Die ScriptWrapperClass ist für den Aufruf der vbcompileter bereit
''' </summary>
Public Class clMyCollectionScriptWrapper
    ''' <summary>
    ''' Typed as Object so the calls below are late-bound and resolved at run time against the
    ''' wrapped collection.
    ''' </summary>
    Private mitem As Object

    Public Sub New(ByVal oCol As clManagedClass)
        mitem = oCol
    End Sub

    Public Function GetBaseCollection() As Object
        Return mitem
    End Function

    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return CBool(mitem.IsEmpty)
        End Get
    End Property

    Public ReadOnly Property myUBound() As Integer
        Get
            Return CInt(mitem.myUBound)
        End Get
    End Property

    Public ReadOnly Property myLBound() As Integer
        Get
            Return CInt(mitem.myLBound)
        End Get
    End Property

    Public Sub Remove(ByVal it As Object)
        mitem.Remove(it)
    End Sub

    Public Sub Add(ByVal itemdata As Object)
        mitem.Add(itemdata)
    End Sub

    Default Public ReadOnly Property Item(ByVal litem As Integer) As Object
        Get
            Return mitem.Item(litem)
        End Get
    End Property

    Public Function add_Special(ByVal itemtyp As Integer, Optional ByVal noAdd As Boolean = False) As Object
        ' itemtyp is not read. A True noAdd throws; otherwise the wrapped add_Special creates the
        ' item and always appends it.
        If noAdd Then
            Throw New MimevelException("clMyCollectionScriptWrapper:Add_Special has no second parameter!")
        End If
        Return mitem.add_Special()
    End Function

    Public Function Count() As Integer
        Return CInt(mitem.Count())
    End Function

End Class

' Adapts ucTabDefControl to a custom form field whose Data is the key of ParentID. Writing Data
' builds a new clRowIdentifier for the current TableID, so TableID must be set first. Table "21"
' uses the value for both identifier arguments. Tables not owned by a product or mandator build
' the identifier from their TableMap entry. Product- and mandator-owned tables take the owner of
' the PR or MO row in CurrentDatablock.
Imports eAgentur.xtbl
Imports mimevel.common.Exceptions 'Bug#79194-V17716

Public Class ucCustomFormTabDefControl
    Inherits ucTabDefControl
    Implements ICustomFormControl

    Public Property Data As Object Implements ICustomFormControl.Data
        Get
            Return ParentID.Key
        End Get
        Set(value As Object)
            ' The empty and unknown TableID checks come first, so the TableMap(TableID) lookups in
            ' the later branches never meet a missing key.
            If String.IsNullOrEmpty(TableID) Then
                Throw New MimevelException(_T("", Nothing))
            ElseIf Not TableMap.ContainsKey(TableID) Then
                Throw New MimevelException(_TF("Die TableID {0} ist in der Tablemap nicht vorhanden.", TableID))
            ElseIf TableID = "21" Then
                ' columnexpressions will be handled like fields
                ParentID = New clRowIdentifier(MakeText(value), MakeText(value), TableID)
            ElseIf (TableMap(TableID).OwnerType <> enOwnerType.enOwnerProdukt) AndAlso
                   (TableMap(TableID).OwnerType <> enOwnerType.enOwnerMandator) Then
                ParentID = New clRowIdentifier(MakeText(value), TableMap(TableID))
            ElseIf CurrentDatablock.Rows.ContainsKey(xtbl.PR.Table) AndAlso (TableMap(TableID).OwnerType = enOwnerType.enOwnerProdukt) Then
                ParentID = New clRowIdentifier(MakeText(value), CurrentDatablock.Rows(PR.Table).Owner, TableID)
            ElseIf CurrentDatablock.Rows.ContainsKey(xtbl.MO.Table) AndAlso (TableMap(TableID).OwnerType = enOwnerType.enOwnerMandator) Then
                ParentID = New clRowIdentifier(MakeText(value), CurrentDatablock.Rows(MO.Table).Owner, TableID)
            Else
                Throw New MimevelException(_T("", Nothing))
            End If
        End Set
    End Property

    Private moExtension As New clCustomFormControlExtension(Me)
    Public ReadOnly Property Extension As clCustomFormControlExtension Implements ICustomFormControl.Extension
        Get
            Return moExtension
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
        MyBase.Select()
    End Sub

    Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
        Get
            Return "TabDefControl"
        End Get
    End Property
End Class

''' <summary>
''' Declares attributes that map classes to table IDs and properties to field IDs, to be read
''' through reflection. TableID names a class's table; FieldID and its get-only and set-only
''' subclasses give a property one field for reading and writing, and FieldJoin adds an owner field
''' and a table. FieldIDs and FieldIDsSetOnly hold several field IDs and hand back the one whose
''' text starts with a given table ID.
''' </summary>
<AttributeUsage(AttributeTargets.Class, [Inherited]:=True, allowmultiple:=False)>
Public Class TableID
    Inherits Attribute
    Public ID As String
    Public Sub New(strTableID As String)
        ID = strTableID
    End Sub


    Public Shared Function GetTableID(ByVal type As Type) As String
        ' Takes the first TableID found on the type or its base types, so a subclass uses its base
        ' class's table unless it declares its own.
        Return CType(type.GetCustomAttributes(GetType(TableID), True)(0), TableID).ID
    End Function
End Class

<AttributeUsage(AttributeTargets.Property, [Inherited]:=True, allowmultiple:=False)>
Public Class FieldID
    Inherits Attribute
    Public GetID As String
    Public SetID As String
    ''' <summary>
    ''' Stays Nothing unless the two-argument constructor is used.
    ''' </summary>
    Public DefaultValue As Object = Nothing
    Public Sub New(strFieldID As String)
        GetID = strFieldID
        SetID = strFieldID
    End Sub
    Public Sub New(strFieldID As String, oDefault As Object)
        GetID = strFieldID
        SetID = strFieldID
        DefaultValue = oDefault
    End Sub

    Public Overridable ReadOnly Property CanGet As Boolean
        Get
            ' An empty or Nothing ID disables reading; subclasses override this to make a field
            ' one-directional.
            Return Not String.IsNullOrEmpty(GetID)
        End Get
    End Property

    Public Overridable ReadOnly Property CanSet As Boolean
        Get
            Return Not String.IsNullOrEmpty(SetID)
        End Get
    End Property

End Class
<AttributeUsage(AttributeTargets.Property, [Inherited]:=True, allowmultiple:=False)>
Public Class FieldIDs
    Inherits Attribute

    Private arrFields As String()
    Public Sub New(ParamArray FieldIDs As String())
        arrFields = FieldIDs
    End Sub
    Public Function GetAttribute(strTableID As String) As FieldID
        For Each fld In arrFields
            ' Matches by prefix and returns the first hit, so with table ID T1 and fields T2.A and
            ' T1.B this yields T1.B; no match returns Nothing.
            If fld.StartsWith(strTableID) Then
                ' The two-argument constructor here also makes the field ID its own DefaultValue.
                Return New FieldID(fld, fld)
            End If
        Next

        Return Nothing
    End Function

    Public Function GetAttributes() As IEnumerable(Of FieldID)
        ' A Static local here is per attribute instance: the list is filled on the first call and
        ' the same list is returned afterwards.
        Static mFields As New List(Of FieldID)
        If mFields.Count = 0 Then
            For Each fld In arrFields
                mFields.Add(New FieldID(fld, fld))
            Next
        End If
        Return mFields
    End Function
End Class

<AttributeUsage(AttributeTargets.Property, [Inherited]:=True, allowmultiple:=False)>
Public Class FieldJoin
    Inherits Attribute
    Public GetID As String
    Public SetID As String
    Public GetOwnerID As String
    Public SetOwnerID As String
    Public GetTableID As String
    Public SetTableID As String
    Public DefaultValue As Object = Nothing
    Public Sub New(strFieldID As String, strOwnerFieldID As String, strTableID As String)
        GetID =  strFieldID
        SetID = strFieldID
        GetOwnerID = strOwnerFieldID
        SetOwnerID = strOwnerFieldID
        GetTableID = strTableID
        SetTableID = strTableID
    End Sub

    Public Overridable ReadOnly Property CanGet As Boolean
        Get
            ' A join needs both the field ID and the owner field ID; the table ID is not checked.
            Return Not String.IsNullOrEmpty(GetID) AndAlso Not String.IsNullOrEmpty(GetOwnerID)
        End Get
    End Property

    Public ReadOnly Property CanSet As Boolean
        Get
            Return Not String.IsNullOrEmpty(SetID) AndAlso Not String.IsNullOrEmpty(SetOwnerID)
        End Get
    End Property
End Class


Public Class FieldIDSetOnly
    Inherits FieldID

    Public Sub New(strFieldID As String)
        MyBase.New(strFieldID)
    End Sub

    Public Overrides ReadOnly Property CanGet As Boolean
        Get
            ' False regardless of GetID, so only setting is allowed.
            Return False
        End Get
    End Property
End Class
Public Class FieldIDGetOnly
    Inherits FieldID

    Public Sub New(strFieldID As String)
        MyBase.New(strFieldID)
    End Sub

    Public Overrides ReadOnly Property CanSet As Boolean
        Get
            Return False
        End Get
    End Property
End Class
<AttributeUsage(AttributeTargets.Property, [Inherited]:=True, allowmultiple:=False)>
Public Class FieldIDsSetOnly
    Inherits Attribute
    Private arrFields As String()
    Public Sub New(ParamArray FieldIDs As String())
        arrFields = FieldIDs
    End Sub
    Public Function GetAttribute(strTableID As String) As FieldIDSetOnly
        For Each fld In arrFields
            If fld.StartsWith(strTableID) Then
                ' Unlike FieldIDs, the result carries no DefaultValue.
                Return New FieldIDSetOnly(fld)
            End If
        Next

        Return Nothing
    End Function

    Public Function GetAttributes() As IEnumerable(Of FieldIDSetOnly)
        Static mFields As New List(Of FieldIDSetOnly)
        If mFields.Count = 0 Then
            For Each fld In arrFields
                mFields.Add(New FieldIDSetOnly(fld))
            Next
        End If
        Return mFields
    End Function
End Class

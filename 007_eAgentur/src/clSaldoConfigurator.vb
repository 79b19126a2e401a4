' Edits which transaction-type groups belong to a saldo and recalculates that saldo over the
' transaction rows this list holds. Types, TypeGroups, Saldos and TypeGroupRef hold the lookup
' data, and each clSaldoGroupReference in TypeGroupRef links one group to one saldo. CurrentSaldo
' selects the saldo being edited and must be set before the add, remove, listing and RecalcSaldo
' methods, which read its ID. A type belongs to a saldo when its Gruppe has a reference for that
' saldo. RecalcSaldo tests each row's Konto and Gegenkonto against the IDs of those types.
Imports mimevel

Public Class clSaldoConfigurator
    Inherits clBindingListViewForRowObjects(Of clSaldoConfigurator.clSaldoConfigTransaction)
    Public Types As New clBindingListViewForRowObjects(Of clFondsTransactionType)
    Public TypeGroups As New clBindingListViewForRowObjects(Of clFondsTransactionTypeGroup)
    Public Saldos As New clBindingListViewForRowObjects(Of clSaldo)
    Public TypeGroupRef As New clBindingListViewForRowObjects(Of clSaldoGroupReference)
    Public Property CurrentSaldo As clSaldo


    ''' <summary>
    ''' One row of table 60; the FieldID properties map to its columns, while SaldoKto, SaldoGko and
    ''' Saldo carry no FieldID and are filled in by RecalcSaldo.
    ''' </summary>
    Public Class clSaldoConfigTransaction
        Inherits clRowObjectsBase

        Public Sub New()
            SaldoKto = False
            SaldoGko = False
        End Sub

        Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(DataBlock, oRow)
            SaldoKto = False
            SaldoGko = False
        End Sub

        <mdColumnStyle.NoColumn>
        Public Overrides ReadOnly Property TableID As String
            Get
                Return "60"
            End Get
        End Property

        <FieldID("60005")>
        Public Property ValutaDatum As Date
        <FieldID("60003")>
        Public Property Text As String
        <FieldID("60004")>
        Public Property Wert As Decimal

        <FieldID("60661")>
        Public Property Konto As Integer

        Public Property SaldoKto As Boolean

        <FieldID("60008")>
        Public Property Gegenkonto As Integer
        Public Property SaldoGko As Boolean
        Public Property Saldo As Decimal
    End Class

    ''' <summary>
    ''' Linear search of Types by ID; returns Nothing when no type matches.
    ''' </summary>
    Public Function GetTransType(lType As Integer) As clFondsTransactionType
        For Each trans As clFondsTransactionType In Types
            If trans.ID = lType Then Return trans
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns an error text, or Nothing once the type's group has been added. Type 0, an unknown
    ''' type and a type whose group is 0 are each rejected before AddGroupToSaldo runs.
    ''' </summary>
    Public Function AddTypeToSaldo(Type As Integer) As String
        If Type = 0 Then Return _T("Es wurde ein fehlerhafter Buchungsschluessel angegeben.", Nothing)
        Dim oType = GetTransType(Type)
        If oType Is Nothing Then Return _TF("Es wurde ein nicht existenter Buchungsschluessel angegeben: {0}", Type)
        Dim nTargetGroup = oType.Gruppe
        If nTargetGroup = 0 Then Return _TF("Das Konto {0} ""{1}"" hat keine gültige Gruppe eingetragen. Das Konto kann nicht hinzugefügt werden.", Type, oType.Description)

        Return AddGroupToSaldo(nTargetGroup)
    End Function

    ''' <summary>
    ''' Links nGroup to CurrentSaldo unless that pair already exists, in which case it returns a
    ''' message and adds nothing; Nothing means success.
    ''' </summary>
    Public Function AddGroupToSaldo(nGroup As Integer) As String
        Dim group As New clSaldoGroupReference(DataBlock)
        group.Group = nGroup
        group.Saldo = CurrentSaldo.ID
        For Each ref As clSaldoGroupReference In TypeGroupRef
            If ref.Group = nGroup AndAlso ref.Saldo = CurrentSaldo.ID Then
                Return _TF("Die Gruppe {0} ist bereits im aktuellen Saldo enthalten und wird daher nicht erneut hinzugefügt.", nGroup)
            End If
        Next
        TypeGroupRef.Add(group)
        Return Nothing
    End Function

    ''' <summary>
    ''' The type must exist in Types, since its Gruppe is read without a check.
    ''' </summary>
    Public Sub RemoveTypeFromSaldo(Type As Integer)
        Dim oType = GetTransType(Type)
        RemoveGroupFromSaldo(oType.Gruppe)
    End Sub

    ''' <summary>
    ''' Removes the first reference to Group among the current saldo's references only; references
    ''' belonging to other saldos are not searched.
    ''' </summary>
    Public Sub RemoveGroupFromSaldo(Group As Integer)
        Dim ref As clSaldoGroupReference = Nothing
        For Each entry As clSaldoGroupReference In GetGroupsRefs()
            If entry.Group = Group Then
                ref = entry
                Exit For
            End If
        Next
        TypeGroupRef.Remove(ref)
    End Sub

    ''' <summary>
    ''' Returns type IDs, not group IDs, for every type whose group is linked to oSaldo.
    ''' </summary>
    Private Function GetTransTypesInSaldo(oSaldo As clSaldo) As List(Of Integer)
        Dim lret As New List(Of Integer)
        Dim Groups As List(Of Integer) = GetGroupsInSaldo(oSaldo)
        For Each ttype In Types
            If Groups.Contains(ttype.Gruppe) Then lret.Add(ttype.ID)
        Next
        Return lret
    End Function

    Private Function GetGroupsInSaldo(oSaldo As clSaldo) As List(Of Integer)
        Dim lret As New List(Of Integer)
        For Each ref As clSaldoGroupReference In TypeGroupRef
            If ref.Saldo = oSaldo.ID Then
                lret.Add(ref.Group)
            End If
        Next
        Return lret
    End Function

    ''' <summary>
    ''' Builds a new list on each call, so adding to or removing from the result does not change
    ''' TypeGroupRef.
    ''' </summary>
    Public Function GetGroupsRefs() As clBindingListView(Of clSaldoGroupReference)
        Dim lret As New clBindingListView(Of clSaldoGroupReference)

        For Each grp As clSaldoGroupReference In TypeGroupRef
            If grp.Saldo.Equals(CurrentSaldo.ID) Then lret.Add(grp)
        Next

        Return lret
    End Function

    Public Function GetGroups() As clBindingListView(Of clFondsTransactionTypeGroup)
        Dim lret As New clBindingListView(Of clFondsTransactionTypeGroup)
        Dim Groups As List(Of Integer) = GetGroupsInSaldo(CurrentSaldo)
        For Each group In TypeGroups
            If Groups.Contains(group.ID) Then lret.Add(group)
        Next
        Return lret
    End Function

    Public Function GetTypes() As clBindingListView(Of clFondsTransactionType)
        Dim lret As New clBindingListView(Of clFondsTransactionType)
        Dim Groups As List(Of Integer) = GetGroupsInSaldo(CurrentSaldo)
        For Each type In Types
            If Groups.Contains(type.Gruppe) Then lret.Add(type)
        Next
        Return lret
    End Function

    ''' <summary>
    ''' Per row, Wert counts positive when Konto is one of the saldo's type IDs and negative when
    ''' Gegenkonto is, and Negieren flips the sign. With Wert 100: only Konto gives 100, only
    ''' Gegenkonto gives -100, and both or neither give 0. Each row's Saldo and flags are stored,
    ''' and the total is returned.
    ''' </summary>
    Public Function RecalcSaldo() As Decimal
        Dim lret As Decimal
        ' Despite its name, this list holds the type IDs from GetTransTypesInSaldo, which are what
        ' Konto and Gegenkonto are compared with.
        Dim Groups As List(Of Integer) = GetTransTypesInSaldo(CurrentSaldo)
        For Each transSaldo In Me.Items
            Dim olocal As Decimal = 0
            If Groups.Contains(transSaldo.Konto) Then
                olocal = transSaldo.Wert
                transSaldo.SaldoKto = True
            Else
                transSaldo.SaldoKto = False
            End If
            If Groups.Contains(transSaldo.Gegenkonto) Then
                olocal -= transSaldo.Wert
                transSaldo.SaldoGko = True
            Else
                transSaldo.SaldoGko = False
            End If
            If CurrentSaldo.Negieren Then
                olocal = -olocal
            End If
            transSaldo.Saldo = olocal
            lret += olocal
        Next
        Return lret
    End Function

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oFillBasis As clRowIdentifier)
        MyBase.New(oDataBlock)
    End Sub
End Class

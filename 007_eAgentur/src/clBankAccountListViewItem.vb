' Wraps bank-account rows of a clDataBlock as list-view items for a bound list. Each item stores
' only the data block and the row identifier; IBAN and Bezeichner are read from the block on every
' access through fields B2802 and B2930, so displayed values follow edits to the row. The
' parameterless Factory also creates a new row in table B2 with an autocounter, and Delete removes
' the row recursively through clDataEngine.
Partial Public Class clBankAccountItems
    Inherits clBindingListView(Of clBankAccountListViewItem)

    Sub New(ByVal Datablock As clDataBlock, ByVal oRows As List(Of clRowData))

        For Each oRow As clRowData In oRows
            ' Nothing entries in the row list are skipped; each other row adds one item.
            If oRow IsNot Nothing Then
                AddRange(clBankAccountListViewItem.Factory(oRow, Datablock))
            End If
        Next

    End Sub

    Public Class clBankAccountListViewItem

        Private moDatablock As clDataBlock = Nothing

        Public Identifier As clRowIdentifier

        Public Sub New(ByVal Datablock As clDataBlock)
            moDatablock = Datablock
        End Sub

        <ColumnStyle("Icon", "", 20, "")>
        Public ReadOnly Property Icon As Image
            Get

                Return IconStore.GetImage("Bank,16", 16, clIconStore.enIconState.NormalIcon)
            End Get
        End Property

        <ColumnStyle("Table", "", 20, "")>
        Public ReadOnly Property Table As String
            Get
                Return Identifier.Table.TableID
            End Get
        End Property

        <ColumnStyle("IBAN", "", 100, "")>
        Public ReadOnly Property IBAN As String
            Get
                ' Requires the row for this identifier to be present in the block; the field is
                ' found by its id in the block's field map.
                Dim oRow As clRowData = moDatablock.QueryRow(Identifier, False)
                Return oRow.FieldData(moDatablock.FieldMap.Item("B2802"), moDatablock).ValueString
            End Get
        End Property

        <ColumnStyle("Bezeichner", "", 245, "")>
        Public ReadOnly Property Bezeichner As String

            Get

                Dim oRow As clRowData = moDatablock.QueryRow(Identifier, False)
                Return oRow.FieldData(moDatablock.FieldMap.Item("B2930"), moDatablock).ValueString

            End Get
        End Property

        ''' <summary>
        ''' Returns a one-element list so the constructor can pass it straight to AddRange.
        ''' </summary>
        Friend Shared Function Factory(ByVal oRow As clRowData, ByVal Datablock As clDataBlock, Optional ByVal bIncludeHiddenItems As Boolean = False) As List(Of clBankAccountListViewItem)
            Dim oBankAccountEntries As New List(Of clBankAccountListViewItem)
            Dim oListItem As New clBankAccountListViewItem(Datablock)
            oListItem.Identifier = oRow.Identifier
            oBankAccountEntries.Add(oListItem)
            Return oBankAccountEntries
        End Function

        ''' <summary>
        ''' Creates the row right away so a new item has a real identifier, like rows in the
        ''' overview list.
        ''' </summary>
        Friend Shared Function Factory(ByVal Datablock As clDataBlock) As clBankAccountListViewItem
            ' Muss auch hier einen Datensatz erzeugen, da das Verhalten von LE anderst wäre als in der Übersichtsliste
            Dim oNewRow As clRowData = Datablock.GetNewRowWithAutocounter(Datablock.TableMap("B2"), Nothing)

            Dim oListItem As New clBankAccountListViewItem(Datablock)
            oListItem.Identifier = oNewRow.Identifier
            Return oListItem
        End Function

        Public Sub Delete(ByVal oDataBlock As clDataBlock)
            clDataEngine.DeleteDataRecursive(oDataBlock, Identifier, True, Nothing)
        End Sub


    End Class


End Class

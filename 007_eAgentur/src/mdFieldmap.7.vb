' Describes joins between two tables of the field map and the shared codes and enumerations around
' them. Each join entry pairs a key field and an owner field on each side, plus an optional
' discriminator field that holds the code of the destination table. An entry is turned into SQL
' join conditions, reversed or cloned copies, row identifiers and index descriptions. Every field
' code is resolved through the global FieldMap to its real column name. Reverse moves the
' discriminator into Table2FieldReverse, where GetJoinDestTable still finds it.
Imports garveLin.mdFieldmap
Imports eAgentur.clExecLayer
Imports eAgentur

Namespace Global.garveLin

Partial Public Module mdFieldmap

    Partial Public Class JoinMapEntry
        'identifiziert eine Zeile in Tabelle2

        <Obsolete("use constructor with strTable2Field", False)> Public Sub New(strTable1 As String, strTable2 As String, strField1 As String, strField2 As String, strOwner1 As String, strOwner2 As String, bUseForUI As Boolean, bBlockDelete As Boolean, bBlockDeleteRev As Boolean, bIsReference As Boolean, bIsOptional As Boolean, bCreateIndex As Boolean)
            ' Forwards with no discriminator field and with the reverse delete block passed as
            ' False, then reports the deprecation once under this constructor's name.
            Me.New(strTable1, strTable2, strField1, strField2, strOwner1, strOwner2, Nothing, bUseForUI,
                bBlockDelete, False, bIsReference, bIsOptional, bCreateIndex)
            ShowDeprecationErrorOnce("mdFieldMap.JoinMapEntry.New")
        End Sub

        ''' <summary> Verknüpfung nur für eine Abfrage (From.AddTable): ohne Oberfläche, Löschsperre, Referenz und Index.
        ''' </summary>
        Public Sub New(strTable1 As String, strTable2 As String, strField1 As String, strField2 As String, strOwner1 As String, strOwner2 As String)
            ' All flags are False, so the entry is never shown in the UI, never blocks deletes and
            ' never asks for an index.
            Me.New(strTable1, strTable2, strField1, strField2, strOwner1, strOwner2, Nothing, False, False, False, False, False, False)
        End Sub


        Public Sub New(strTable1 As String, strTable2 As String, strField1 As String, strField2 As String,
            strOwner1 As String, strOwner2 As String,
            strTable2Field As String, bUseForUI As Boolean, bBlockDelete As Boolean, bBlockDeleteRev As Boolean, bIsReference As Boolean, bIsOptional As Boolean, bCreateIndex As Boolean)
            ' Every other constructor, Reverse and Clone end up here, so these assignments are the
            ' only place the entry's fields are set.
            Table1 = strTable1
            Table2 = strTable2
            Field1 = strField1
            Field2 = strField2
            Owner1 = strOwner1
            Owner2 = strOwner2
            Table2Field = strTable2Field
            UseForUI = bUseForUI
            BlockDelete = bBlockDelete
            BlockDeleteRev = bBlockDeleteRev
            IsReference = bIsReference
            IsOptional = bIsOptional
            CreateIndex = bCreateIndex
        End Sub

        Public Function Purpose() As String
            ' Builds the key from both field codes, so Field1 "A" and Field2 "B" give "PURPA_B".
            Return "PURP" & Field1 & "_" & Field2
        End Function

        Public Function Reverse() As JoinMapEntry
            ' Swaps tables, fields, owners and the two delete blocks. Table2Field becomes Nothing,
            ' so the discriminator clause and index column drop out, but GetJoinDestTable still
            ' sees it through Table2FieldReverse. CreateIndex is always False for the copy.
            Return New JoinMapEntry(Table2, Table1, Field2, Field1, Owner2, Owner1, Nothing, UseForUI, BlockDeleteRev, BlockDelete, IsReference, IsOptional, False) With {.Table2FieldReverse = Table2Field}
        End Function

        Public Function Clone() As JoinMapEntry
            ' Copies every constructor value except CreateIndex, which is False, and does not
            ' carry Table2FieldReverse over.
            Return New JoinMapEntry(Table1, Table2, Field1, Field2, Owner1, Owner2, Table2Field, UseForUI, BlockDelete, BlockDeleteRev, IsReference, IsOptional, False)
        End Function

        Public Function SQL() As String
            Dim oField1 As FieldMap.Entry = mdGlobals.FieldMap.Item(Field1)
            Dim oField2 As FieldMap.Entry = mdGlobals.FieldMap.Item(Field2)
            Dim oOwner1 As FieldMap.Entry = mdGlobals.FieldMap.Item(Owner1)
            Dim oOwner2 As FieldMap.Entry = mdGlobals.FieldMap.Item(Owner2)
            ' A discriminator is looked up only when Table2Field is non-empty. For reversed
            ' entries this is Nothing, so no third condition is emitted.
            Dim oTable2Field As FieldMap.Entry = If(IsNotEmpty(Table2Field), mdGlobals.FieldMap.Item(Table2Field), Nothing)
            ' Produces "f1 = f2 AND o1 = o2 " with unqualified column names, plus "AND d = 'dest'
            ' " when a discriminator exists. The trailing space lets callers append text directly.
            Return oField1.RealFieldName & " = " & oField2.RealFieldName & " AND " & oOwner1.RealFieldName & " = " & oOwner2.RealFieldName & " " &
                If(oTable2Field IsNot Nothing, "AND " & oTable2Field.RealFieldName & " = '" & GetJoinDestTable() & "' ", "")
        End Function

        Public Function SQL(strTableAlias1 As String, strTableAlias2 As String) As String
            Dim oField1 As FieldMap.Entry = mdGlobals.FieldMap.Item(Field1)
            Dim oField2 As FieldMap.Entry = mdGlobals.FieldMap.Item(Field2)
            Dim oOwner1 As FieldMap.Entry = mdGlobals.FieldMap.Item(Owner1)
            Dim oOwner2 As FieldMap.Entry = mdGlobals.FieldMap.Item(Owner2)
            Dim oTable2Field As FieldMap.Entry = If(IsNotEmpty(Table2Field), mdGlobals.FieldMap.Item(Table2Field), Nothing)
            ' The discriminator column goes to the alias of the table that owns it. With Table1
            ' "12", Table2 "34" and Table2Field "34010", the destination is "12", so the clause
            ' reads "AND alias2.col = '12' ". A field starting with "12" would give destination
            ' "34" on alias1.
            Return strTableAlias1 & "." & oField1.RealFieldName & " = " & strTableAlias2 & "." & oField2.RealFieldName & " AND " &
                strTableAlias1 & "." & oOwner1.RealFieldName & " = " & strTableAlias2 & "." & oOwner2.RealFieldName & " " &
                If(oTable2Field IsNot Nothing,
                   If(GetJoinDestTable() = Table1,
                      "AND " & strTableAlias2 & "." & oTable2Field.RealFieldName & " = '" & GetJoinDestTable() & "' ",
                      "AND " & strTableAlias1 & "." & oTable2Field.RealFieldName & " = '" & GetJoinDestTable() & "' "),
                   "")
        End Function

        Public Function GetIdentifier(oRow As clRowData) As clRowIdentifier
            ' Uses this row's Field1 and Owner1 values together with Table2 to point at the joined
            ' row.
            Return New clRowIdentifier(oRow.FieldData(Field1, Nothing).ValueString, oRow.FieldData(Owner1, Nothing).ValueString, Table2)
        End Function

        Friend Function GetIndex() As clExecLayer.clDBFunctions.clIndex
            Dim oIndex As New clExecLayer.clDBFunctions.clIndex()
            ' Named from Field1, Owner1 and the optional discriminator so each distinct join gets
            ' its own index name. The index lies on Table1 with the columns in that order.
            oIndex.Name = "IX_JOINMAP_" & Field1 & "_" & Owner1 & If(IsNotEmpty(Table2Field), "_" & Table2Field, "")
            oIndex.Table = mdGlobals.TableMap(Table1).SQLTableName
            oIndex.FieldsEquality.Add(mdGlobals.FieldMap.Item(Field1).RealFieldName)
            oIndex.FieldsEquality.Add(mdGlobals.FieldMap.Item(Owner1).RealFieldName)
            If IsNotEmpty(Table2Field) Then
                oIndex.FieldsEquality.Add(mdGlobals.FieldMap.Item(Table2Field).RealFieldName)
            End If
            Return oIndex
        End Function

        Friend Function GetJoinDestTable() As String
            ' Takes Table2Field, or Table2FieldReverse when that is Nothing. A field code that
            ' begins with Table2's code lies in table 2 and points at Table1, otherwise the
            ' destination is Table2.
            If Not Coalesce(Of String)(Table2Field, Table2FieldReverse).StartsWith(Table2) Then
                Return Table2
            End If
            Return Table1
        End Function

    End Class

    Public Class FL

        ''' <summary>
        ''' Field codes of the field-map table itself, whose table code "00" is also what Table()
        ''' looks up.
        ''' </summary>
        Public Const _TableID = "00" 'veraltet
        Public Const FieldID = "00000"
        Public Const Owner = "00999"
        Public Const TableId = "00800"
        Public Const FieldType = "00801"
        Public Const FieldFormat = "00802"
        Public Const FriendlyName = "00803"
        Public Const TableName = "00804"
        Public Const RealFieldName = "00805"
        Public Const Parameters = "00806" 'Bsp: GroupenFelder: Gruppenname=UPDATE;IDFeldFahrzeug=00700;NameFeldFahrzeugName=00701;
        Public Const Group = "00807" 'enthält die Gruppenzugehörigkeit des Feldes
        Public Const Deprecated = "00808" 'Boolean - Flag zur Kennzeichnung deprecated Felder
        Public Const Changed = "00900" 'veraltet
        Public Const ReplicationDate = "00901"
        Public Const Modified = "00907"
        Public Const ModifiedBy = "00908"

        Public Const ConfigPath = "00917"
        Public Const ConfigHash = "00914"

        Public Shared Function Table() As TableMap.Entry
            Return mdGlobals.TableMap("00")
        End Function

    End Class

    Public Enum enAPIType
        enFrontdesk = 0
        enBackoffice = 1
    End Enum

    Public Enum enFIDTranslation
        enNew2Old
        enOld2New
    End Enum

    ''' <summary>
    ''' The Description attributes hold the display names of each type, and the explicit numbers
    ''' keep each member's value fixed.
    ''' </summary>
    Public Enum enFieldType
        ''' <summary>Feld ohne Typ (wird als Textfeld gezeigt).</summary>
        enEmpty = 0
        <ComponentModel.Description("Text")>
        enString = 1
        <ComponentModel.Description("Ganzzahl")>
        enInt = 2
        <ComponentModel.Description("Ja/Nein")>
        enBool = 3
        <ComponentModel.Description("Ganzzahl (auto)")>
        enAutoCounterInt = 4
        <ComponentModel.Description("Datum")>
        enDate = 5
        <ComponentModel.Description("Kommazahl")>
        enFloat = 6
        <ComponentModel.Description("Zähler")>
        enAutoCounterXP = 7
        <ComponentModel.Description("langer Text")>
        enMemo = 8
        <ComponentModel.Description("Datei (binär)")>
        enBLOB = 9
        <ComponentModel.Description("Datum und Uhrzeit")>
        enTimeStamp = 10
    End Enum

    Public Enum enLogType
        enNone = 0
        enNoInserts = 1
        enFull = 2
    End Enum

    ''' <summary>
    ''' Explicit values keep each owner kind's number fixed. enOwnerMultiSystem follows enUnknown
    ''' with 7.
    ''' </summary>
    Public Enum enOwnerType
        enOwnerVertrieb = 0
        enOwnerProdukt = 1
        enOwnerMandant = 2
        enOwnerMandator = 3
        enOwnerSystem = 4
        enOwnerMimevel = 5
        enUnknown = 6
        ''' <summary>Systemdaten, die mehrere Systeme teilen (Systemkonfiguration).</summary>
        enOwnerMultiSystem = 7
    End Enum

    Public Enum enSearchMode
        enDefault = 0
        enPhonetic = 1
        enOnlyNumbers = 2
    End Enum

    ''' <summary>
    ''' No explicit values are given, so the members number from 0 in declaration order.
    ''' </summary>
    Public Enum enSoftware
        enCommon
        enIxbeRen
        enDalmeRia
        enMimevelLive
    End Enum

End Module
End Namespace

' Identifies a data row by a table map entry, an owner and a key, plus a second key for tables
' with a Key2 column, and turns that identity into several string forms. The forms are the
' underscore FullID, the plus-separated WebFullID and the tab-separated Serialize form, each
' parsed back through TableMap lookups. Equality compares the values directly, while hashing and
' ordering go through FullID. Tag checks and change-log reads pass the identifier on to
' clTagResult and clRowLogReader. The alias subclass keeps its alias inside the table entry by
' wrapping it, and prefixes it to its IDs. The recipient subclass copies an identifier and adds a
' list of further identifiers.
Imports System.Threading
Imports eAgentur.eAgentur.ABAS.Interfaces.Rows
Imports eAgentur.Tools
Imports eAgentur.SOAP


<DebuggerDisplay("clRowIdentifier table={Table.TableID} owner={Owner} key={Key}")>
Public Class clRowIdentifier
    Implements IEqualityComparer(Of clRowIdentifier), IComparable(Of clRowIdentifier), IComparer


#Region "Properties"

#Region "Imports"

    ''' <summary>
    ''' Becomes Nothing when TableID is set to an empty or unknown ID; FullID then returns "".
    ''' </summary>
    Private mTable As mdFieldmap.TableMap.Entry

    ''' <summary>
    ''' Owner and key start as "" rather than Nothing, so a fresh instance reports IsEmpty and the
    ''' Integer?/Object constructors keep "" when given Nothing.
    ''' </summary>
    Private mOwner As String = ""

    Private mKey As String = ""

    ''' <summary>
    ''' Stays Nothing unless New2, the copy constructor or the DataRow/IDataReader constructors
    ''' assign it.
    ''' </summary>
    Private mKey2 As String = Nothing

#End Region

    ''' <summary>
    ''' The entry itself is not XML-serialized; TableID carries the table instead, and its setter
    ''' resolves the entry again through TableMap.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()>
    Public Overridable Property Table() As mdFieldmap.TableMap.Entry
        Get
            Return mTable
        End Get
        Set(value As mdFieldmap.TableMap.Entry)
            mTable = value
        End Set
    End Property

    Public Overridable Property TableID() As String
        Get
            Return mTable?.TableID
        End Get
        Set(value As String)
            ' An empty or unknown ID clears the table instead of failing the lookup.
            If String.IsNullOrEmpty(value) OrElse Not TableMap.ContainsKey(value) Then
                mTable = Nothing
            Else
                mTable = TableMap(value)
            End If
        End Set
    End Property

    Public Overridable Property Owner() As String
        Get
            Return mOwner
        End Get
        Set(value As String)
            mOwner = value
        End Set
    End Property


    Public Overridable Property Key() As String
        Get
            Return mKey
        End Get
        Set(value As String)
            mKey = value
        End Set
    End Property


    Public Overridable Property Key2() As String
        Get
            Return mKey2
        End Get
        Set(value As String)
            mKey2 = value
        End Set
    End Property


    Public ReadOnly Property FullID As String
        Get
            ' Example: table "T1", owner "A", key "5" gives "T1_A_5"; if the table has a Key2
            ' column and Key2 is "7", it gives "T1_A_5_7". GetHashCode and CompareTo both depend
            ' on this string.
            If Table Is Nothing Then
                Return ""
            ElseIf Not Table.ContainsKey2Column Then
                Return Table.TableID & "_" & Owner & "_" & Key
            Else
                Return Table.TableID & "_" & Owner & "_" & Key & "_" & Key2
            End If
        End Get
    End Property


    Public Overridable ReadOnly Property WebFullID As String
        Get
            ' Owner comes first and the table last, e.g. "A+5+T1"; the alias subclass overrides
            ' this to put its alias in front.
            If Not Table.ContainsKey2Column Then
                Return Owner & "+" & Key & "+" & Table.TableID
            Else
                Return Owner & "+" & Key & "+" & Key2 & "+" & Table.TableID
            End If
        End Get
    End Property


    Public ReadOnly Property DisplayID As String
        Get
            If Not Table.ContainsKey2Column Then
                Return String.Format("ID {0}, Owner {1} in Tabelle {2}", Key, Owner, Table.TableID)
            Else
                Return String.Format("ID {0}, ID2 {1}, Owner {2} in Table {3}", Key, Key2, Owner, Table.TableID)
            End If
        End Get
    End Property


    Public Overrides Function ToString() As String
        Return FullID
    End Function

#End Region

#Region "Serialization Helpers"

    Public Overridable Function Serialize() As String
        ' Key2 is not written; only the alias subclass adds a fourth tab-separated part.
        Return Table.TableID & vbTab & Owner & vbTab & Key
    End Function


    Public Shared Function DeSerialize(strSerializedRID As String) As clRowIdentifier
        If mdTools.IsEmpty(strSerializedRID) Then Return Nothing
        ' Splits on the tab character; parts 0, 1 and 2 are table, owner and key.
        Dim RIparts() As String = strSerializedRID.Split(vbTab)
        Dim Table As mdFieldmap.TableMap.Entry = TableMap(RIparts(0))
        ' A fourth part is read as Key2 if the table has a Key2 column, otherwise as an alias. For
        ' example, "T1", "A", "5", "X" gives key "5" and owner "A", with "X" as Key2 or as the
        ' alias.
        If RIparts.Length = 4 Then
            If Table.ContainsKey2Column Then
                Return New2(RIparts(2), RIparts(3), RIparts(1), Table)
            Else
                Return New clRowIdentifierWithAlias(RIparts(2), RIparts(1), Table.TableID, RIparts(3))
            End If
        Else
            Return New clRowIdentifier(RIparts(2), RIparts(1), Table)
        End If
    End Function


    Public Function SerializeWithUnderscores() As String
        ' Double underscores separate table, owner and key, the order DeSerializeWithUnderscores
        ' reads back.
        Return Table.TableID & "__" & Owner & "__" & Key

    End Function


    Public Shared Function DeSerializeWithUnderscores(strSerializedRID As String) As clRowIdentifier
        If mdTools.IsEmpty(strSerializedRID) Then Return Nothing
        Dim RIparts() As String = strSerializedRID.Split(CStr("__"))
        Return New clRowIdentifier(RIparts(2), RIparts(1), TableMap(RIparts(0)))
    End Function


    Public Shared Function DeSerializeWebFullID(strSerializedRID As String) As clRowIdentifier
        If mdTools.IsEmpty(strSerializedRID) Then Return Nothing
        ' Reads the plain WebFullID layout: owner at index 0, key at 1, table at 2.
        Dim RIparts() As String = strSerializedRID.Split(New String() {"+"c}, StringSplitOptions.None)
        Return New clRowIdentifier(RIparts(1), RIparts(0), TableMap(RIparts(2)))
    End Function

#End Region

#Region "Constructors"

    ''' <summary>
    ''' XmlSerializer needs a public parameterless constructor; properties are then filled through
    ''' their setters, and TableID resolves the table.
    ''' </summary>
    Public Sub New()
    End Sub


    Public Sub New(strKey As String, strOwner As String, strTable As String)
        mKey = strKey
        mOwner = strOwner
        mTable = TableMap(strTable)
    End Sub


    Public Function GetRow(ByVal DataBlock As clDataBlock, Optional bWithCalculatedFields As Boolean = False) As clRowData
        ' Row retrieval is left entirely to the data block's QueryRow.
        Return DataBlock.QueryRow(Me, bWithCalculatedFields)
    End Function


    Public Sub New(strKey As String, strOwner As String, oTable As mdFieldmap.TableMap.Entry)
        mKey = strKey
        mOwner = strOwner
        mTable = oTable
    End Sub


    Public Shared Function New2(strKey As String, strKey2 As String, strOwner As String, strTable As String) As clRowIdentifier
        ' No constructor takes a second key, so the New2 factories set the private field in an
        ' object initializer, which works because the code is inside the class.
        New2 = New clRowIdentifier(strKey, strOwner, strTable) With {
        .mKey2 = strKey2
        }
    End Function


    Public Shared Function New2(strKey As String, strKey2 As String, strOwner As String, oTable As mdFieldmap.TableMap.Entry) As clRowIdentifier
        New2 = New clRowIdentifier(strKey, strOwner, oTable) With {
        .mKey2 = strKey2
        }
    End Function


    Public Sub New(nKey As Integer?, strOwner As String, strTable As String)
        ' A Nothing key leaves mKey at its "" default.
        If nKey IsNot Nothing Then mKey = nKey.ToString
        mOwner = strOwner
        mTable = TableMap(strTable)
    End Sub


    Public Sub New(nKey As Integer, strOwner As String, strTable As String)
        mKey = nKey.ToString
        mOwner = strOwner
        mTable = TableMap(strTable)
    End Sub


    Public Sub New(oKey As Object, oOwner As Object, strTable As String)
        ' Nothing arguments leave the "" defaults for key and owner; other values are converted
        ' with ToString.
        If oKey IsNot Nothing Then mKey = oKey.ToString
        If oOwner IsNot Nothing Then mOwner = oOwner.ToString
        mTable = TableMap(strTable)

    End Sub


    Public Shared Function New2(strKey As String, strKey2 As String, oTable As mdFieldmap.TableMap.Entry) As clRowIdentifier
        ' Passes no owner, so the owner comes from the table's DefaultOwner.
        Return New clRowIdentifier(strKey, oTable) With {
        .mKey2 = strKey2
        }
    End Function


    Public Sub New(strKey As String, oTable As mdFieldmap.TableMap.Entry)
        mKey = strKey
        mOwner = oTable.DefaultOwner()
        mTable = oTable
    End Sub


    ''' <summary>
    ''' Copies all four values; the table entry is taken by reference, so an EntryWithAlias and its
    ''' alias carry over even though the result is a plain clRowIdentifier.
    ''' </summary>
    Public Sub New(ri As clRowIdentifier)
        mKey = ri.Key
        mKey2 = ri.Key2
        mOwner = ri.Owner
        mTable = ri.Table

    End Sub

    Public Sub New(dr As DataRow)
        ' The table is taken from the field that matches the first column's real name. Each column
        ' is then matched by field ID to the key, Key2 or owner field, and any other column is
        ' ignored.
        mTable = FieldMap.FieldbyRealName(dr.Table.Columns(0).ColumnName).Table
        For Each oColumn As DataColumn In dr.Table.Columns
            Select Case FieldMap.FieldIDbyRealName(oColumn.ColumnName)
                Case mTable.KeyField.FieldID : mKey = MakeText(dr.Item(oColumn))
                Case mTable.Key2Field.FieldID : mKey2 = MakeText(dr.Item(oColumn))
                Case mTable.OwnerField.FieldID : mOwner = MakeText(dr.Item(oColumn))
            End Select
        Next

    End Sub

    Public Sub New(oReader As IDataReader)
        ' Works like the DataRow constructor but reads values with GetString, so the reader must
        ' already be on a row.
        mTable = FieldMap.FieldbyRealName(oReader.GetName(0)).Table
        For i As Integer = 0 To oReader.FieldCount - 1
            Select Case FieldMap.FieldIDbyRealName(oReader.GetName(i))
                Case mTable.KeyField.FieldID : mKey = oReader.GetString(i)
                Case mTable.Key2Field.FieldID : mKey2 = oReader.GetString(i)
                Case mTable.OwnerField.FieldID : mOwner = oReader.GetString(i)
            End Select
        Next

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Vergleicht zwei Row Identifier fachlich (unabhängig von )
    ''' </summary>
    ''' <param name="ri">Zu vergleichendes Objekt</param>
    ''' <returns>True, falls beide </returns>
    Public Function Compare(ri As clRowIdentifier) As Boolean
        ' Key2 is only compared when the argument's table has a Key2 column; a Nothing argument
        ' gives False.
        If ri Is Nothing Then Return False
        If ri.Table.ContainsKey2Column Then
            Return Me.TableID = ri.TableID AndAlso Owner = ri.Owner AndAlso Key = ri.Key AndAlso Key2 = ri.Key2
        Else
            Return Me.TableID = ri.TableID AndAlso Owner = ri.Owner AndAlso Key = ri.Key
        End If
    End Function

    ''' <summary>
    ''' True if owner, key or table ID is empty; Key2 is not checked.
    ''' </summary>
    Public Function IsEmpty() As Boolean
        Return _
        String.IsNullOrEmpty(Owner) OrElse
        String.IsNullOrEmpty(Key) OrElse
        String.IsNullOrEmpty(Me.TableID)
    End Function


    Public Overrides Function Equals(obj As Object) As Boolean
        ' After the reference shortcut, all four values are compared, Key2 included whatever the
        ' table, unlike Compare.
        If ReferenceEquals(Me, obj) Then Return True
        If TypeOf (obj) Is clRowIdentifier Then
            With DirectCast(obj, clRowIdentifier)
                Return _
                    Me.TableID = .TableID AndAlso
                    Owner = .Owner AndAlso
                    Key = .Key AndAlso
                    Key2 = .Key2
            End With
        End If
        Return MyBase.Equals(obj)
    End Function


    Public Overloads Function Equals(x As clRowIdentifier, y As clRowIdentifier) As Boolean Implements IEqualityComparer(Of clRowIdentifier).Equals
        ' Uses Compare, so x must not be Nothing and Key2 is ignored for tables without a Key2
        ' column.
        Return x.Compare(y)
    End Function


    Public Function CompareTo(other As clRowIdentifier) As Integer Implements IComparable(Of clRowIdentifier).CompareTo
        ' Orders by FullID with a culture-sensitive string comparison, not numerically: "T1_A_10"
        ' sorts before "T1_A_9".
        Return String.Compare(FullID, other.FullID)
    End Function


    Public Shared Operator =(first As clRowIdentifier, second As clRowIdentifier) As Boolean
        ' Two Nothing operands are equal; exactly one Nothing operand is unequal; otherwise Equals
        ' decides.
        If first Is Nothing Then Return second Is Nothing
        If second Is Nothing Then Return False
        Return first.Equals(second)
    End Operator


    Public Shared Operator <>(first As clRowIdentifier, second As clRowIdentifier) As Boolean
        If first Is Nothing Then Return Not second Is Nothing
        If second Is Nothing Then Return True
        Return Not first.Equals(second)
    End Operator


    Public Function Compare(This As Object, other As Object) As Integer Implements IComparer.Compare
        ' Both arguments must be clRowIdentifier instances, or DirectCast throws.
        Return DirectCast(This, clRowIdentifier).CompareTo(DirectCast(other, clRowIdentifier))
    End Function


    Public Overrides Function GetHashCode() As Integer
        ' Identifiers that are equal by Equals have equal FullIDs, so they hash the same.
        Return FullID.GetHashCode
    End Function


    Public Overloads Function GetHashCode(ri As clRowIdentifier) As Integer Implements IEqualityComparer(Of clRowIdentifier).GetHashCode
        Return ri.FullID.GetHashCode
    End Function


    Public Function Clone() As clRowIdentifier
        Return New clRowIdentifier(Me)
    End Function


    Friend Function ToFieldDataList() As List(Of clRowData.clFieldData)
        Dim RetVal As New List(Of clRowData.clFieldData)

        ' The dummy table yields an empty list; Key2 is never included.
        If Table.TableID <> DummyTable.TableID Then
            RetVal.Add(New clRowData.clFieldData(Table.KeyField, Key))
            RetVal.Add(New clRowData.clFieldData(Table.OwnerField, Owner))
        End If

        Return RetVal
    End Function

    Public Function CheckTagAccess(Datablock As clDataBlock, nAction As clTagAction.enTagActionBitNo) As clTagAction.clTagActionCheckAccessResult

        ' The identifier becomes the Target of the event args that clTagResult checks for the
        ' requested action.
        Return clTagResult.CheckAccess(Datablock, New clTagAction.clTagActionEventArgs With {.Target = Me, .Action = nAction})

    End Function

    ''' <summary>
    ''' Tag Konfiguration für angegebenen Datenblock und String berechnen
    ''' und als clTagResult-Objekt zurückgeben.
    ''' </summary>
    Public Function GetTagResult(ByVal Datablock As clDataBlock) As clTagResult

        Return New clTagResult(Datablock, Me)

    End Function

    ''' <summary>
    ''' Erzeugt ein Tagresult, in welchem maximal die angegeben Anzahl Tags
    ''' vorkommen. Diese werden nach der absoluten Priorität ausgewählt.
    ''' </summary>
    ''' <remarks>wird verwendet, um den Tag-Count bestmöglich in asp oder winform zu nutzen</remarks>
    Friend Function GetTagPrioTagResult(ByVal Datablock As clDataBlock, ByVal nMaxCount As Integer) As clTagResult
        ' nMaxCount caps how many tags the result holds; clTagResult chooses them by priority.
        Return New clTagResult(Datablock, Me, nMaxCount)
    End Function


    ''' <summary>
    ''' Anzahl der vorhandenen Tags dieses Datensatzes 
    ''' (Ohne genaue Anzeige der betroffenen Tags. Dafür schneller auszurechnen)
    ''' </summary>
    ''' <param name="Datablock">Aktueller Datablock</param>
    ''' <returns>Anzahl der Tags ohne Ergebnis-Tags</returns>
    ''' <remarks>Exakt das, was da steht ;-)</remarks>
    Public Function TagCount(Datablock As clDataBlock) As Integer
        Return clTagResult.TagCount(Datablock, Me)
    End Function

    ''' <summary>
    ''' Gibt an, ob irgendeine Konfiguration den Datensatz findet
    ''' </summary>
    Public Function HasTags(Datablock As clDataBlock) As Boolean
        Return clTagResult.HasTags(Datablock, Me)
    End Function

#End Region

#Region "History"

    Public Function GetChangeLog() As List(Of clRowData)

        ' The reader is created with this identifier; the loop below polls Running every 100 ms
        ' and blocks the calling thread until Running is False, then returns Data.
        Dim RowLogReader As New clRowLogReader(Me)

        'process task synchronously for now because current SQL Server doesn't 
        'support async queries
        Do While RowLogReader.Running
            Thread.Sleep(100)
        Loop
        Return RowLogReader.Data
    End Function

#End Region

End Class


<DebuggerDisplay("clRowIdentifierWithAlias alias={RowAlias} table={Table.TableID} owner={Owner} key={Key}")>
Public Class clRowIdentifierWithAlias
    Inherits clRowIdentifier


    Public Property RowAlias As String
        Get

            ' The alias lives in the table entry: only an EntryWithAlias yields one.
            If TypeOf Table Is mdFieldmap.TableMap.EntryWithAlias Then
                Return DirectCast(Table, mdFieldmap.TableMap.EntryWithAlias).EntryAlias
            Else
                Return Nothing
            End If

        End Get
        Set(value As String)
            ' Wraps the current entry, so setting an alias twice wraps an already wrapped entry.
            Table = New mdFieldmap.TableMap.EntryWithAlias(Table, value)
        End Set
    End Property

    Public ReadOnly Property FullIDWithAlias As String

        Get
            ' In VB, comparing a string with Nothing via = is also true for "", so an empty alias
            ' falls back to FullID. Example: alias "X" gives "X_T1_A_5".
            If RowAlias = Nothing Then Return FullID
            Return RowAlias & "_" & FullID
        End Get

    End Property

    Public Overrides ReadOnly Property WebFullID As String
        Get
            ' Example: alias "X" gives "X+A+5+T1", the four-part layout DeSerializeWebFullID
            ' expects.
            If RowAlias = Nothing Then Return MyBase.WebFullID
            Return RowAlias & "+" & MyBase.WebFullID
        End Get
    End Property

    Public Sub New(oRI As clRowIdentifier, strRowAlias As String)

        ' A Nothing alias falls back to the table's alias. The table is looked up again by
        ' TableID, and Key2 from oRI is not passed on.
        Me.New(oRI.Key, oRI.Owner, oRI.TableID, If(strRowAlias, GetAlias(oRI)))

    End Sub

    Public Sub New(strID As String, strOwner As String, strTable As String, strRowAlias As String)

        MyBase.New(strID, strOwner, strTable)

        ' An alias equal to the table ID is dropped: "T1" on table T1 leaves the identifier
        ' without an alias. A Nothing alias gives Nothing from ?., which If treats as False.
        If strRowAlias?.Equals(TableID) Then strRowAlias = Nothing
        If IsNotEmpty(strRowAlias) Then RowAlias = strRowAlias

    End Sub

    Public Overrides Function ToString() As String
        Return FullIDWithAlias
    End Function
    Public Shared Function GetAlias(oRI As clRowIdentifier) As String
        ' Delegates to clAlias, which may return Nothing when the table has no alias.
        Return clAlias.TryGetAliasFromTable(oRI.Table)

    End Function

    Public Shared Function GetAliasOrTableId(oRI As clRowIdentifier) As String
        Dim strAlias As String = GetAlias(oRI)
        ' Without an alias the plain table ID is returned.
        If strAlias IsNot Nothing Then Return strAlias

        Return oRI.TableID
    End Function

    Public Overrides Function Serialize() As String
        ' With an alias, a fourth tab-separated part is written, which DeSerialize reads back as
        ' an alias only when the table has no Key2 column.
        If RowAlias = Nothing Then Return MyBase.Serialize
        Return Table.TableID & vbTab & Owner & vbTab & Key & vbTab & RowAlias
    End Function


    Public Overloads Shared Function DeSerializeWebFullID(strSerializedRID As String) As clRowIdentifierWithAlias
        If mdTools.IsEmpty(strSerializedRID) Then Return Nothing
        Dim RIparts() As String = strSerializedRID.Split(New String() {"+"c}, StringSplitOptions.None)

        ' Four or more parts mean alias, owner, key, table; three parts mean owner, key, table
        ' with no alias.
        If RIparts.Length > 3 Then
            Return New clRowIdentifierWithAlias(RIparts(2), RIparts(1), RIparts(3), RIparts(0))
        End If

        Return New clRowIdentifierWithAlias(RIparts(1), RIparts(0), RIparts(2), Nothing)

    End Function

    ''' <summary>
    ''' Compares identifiers including their alias, which the base class Equals and hash ignore.
    ''' </summary>
    Class RowIdentifierComparerWithAlias
        Implements IEqualityComparer(Of clRowIdentifier)

        Public Function GetHashCode(obj As clRowIdentifier) As Integer Implements IEqualityComparer(Of clRowIdentifier).GetHashCode
            ' Aliased identifiers hash on FullIDWithAlias; others use the FullID-based hash.
            If TypeOf obj Is clRowIdentifierWithAlias Then
                Return DirectCast(obj, clRowIdentifierWithAlias).FullIDWithAlias.GetHashCode
            Else
                Return obj.GetHashCode
            End If
        End Function

        Public Overloads Function Equals(x As clRowIdentifier, y As clRowIdentifier) As Boolean Implements IEqualityComparer(Of clRowIdentifier).Equals

            ' An aliased identifier only matches another aliased one with the same
            ' FullIDWithAlias; a mixed pair is never equal, and plain pairs compare FullID.
            If TypeOf x Is clRowIdentifierWithAlias OrElse TypeOf y Is clRowIdentifierWithAlias Then

                If TypeOf x Is clRowIdentifierWithAlias AndAlso TypeOf y Is clRowIdentifierWithAlias Then
                    Return CType(x, clRowIdentifierWithAlias).FullIDWithAlias.Equals(CType(y, clRowIdentifierWithAlias).FullIDWithAlias)
                Else
                    Return False
                End If
            Else
                Return x.FullID.Equals(y.FullID)
            End If

        End Function

    End Class
End Class

''' <summary>
''' Recipient, combined from SDB-physicial person (main table)
''' </summary>
<DebuggerDisplay("clRecipient id={Identifier} changed={mChanged} status={mlStatus} col1={Col1Text} col2={Col2Text}")>
Public Class clRecipient
    Inherits clRowIdentifier

    'If to columns in one row
    Public SetIDs As New List(Of clRowIdentifier)
    Public SuffixAppend As String

    ''' <summary>
    ''' Copies key, Key2, owner and table entry from the given identifier.
    ''' </summary>
    Public Sub New(oIdentifier As clRowIdentifier)
        MyBase.New(oIdentifier)

    End Sub

End Class

' Represents a table row exposed as a custom object identified by an entity name, built on
' clOpenDataObject. TableID is resolved lazily from the entity through TableMap unless SetTableId
' has already assigned it. MimevelFields is hidden from serialization, and custom fields are
' passed straight to the base class. When references are set, a target row is required, and this
' row's join column to it receives the target key and, where applicable, the target owner.
Option Strict Off
Imports Newtonsoft.Json
Imports System.Xml.Serialization
Imports eAgentur.mdEService


<Xml.Serialization.XmlTypeAttribute(TypeName:="customobject"), Serializable()>
Public Class clOpenDataCustomObject
    Inherits clOpenDataObject
    Private mstrTableID As String
    <JsonIgnore()>
    Public Overrides ReadOnly Property TableID As String
        Get
            ' The lookup runs only while no id is cached and an entity is present, and the entity
            ' is lowercased before the map search.
            If IsEmpty(mstrTableID) AndAlso IsNotEmpty(Entity) Then
                mstrTableID = TableMap.FindTable(Entity.ToLower).TableID
            End If
            Return mstrTableID
        End Get
    End Property

    Protected Overrides Sub SetTableId(oIdentifier As clRowIdentifier)
        mstrTableID = oIdentifier.TableID
    End Sub


    Private Shadows _Entity As String
    <JsonProperty("entity"), XmlElementAttribute(ElementName:="entity")>
    Public Property Entity As String
        Get
            Return Me._Entity
        End Get
        Set(ByVal value As String)
            Me._Entity = value
        End Set
    End Property

    <XmlIgnore, JsonIgnore()>
    Public Overrides Property MimevelFields As clMimevelField()
        Get
            ' This always returns Nothing and ignores assigned values, so these fields are not
            ' carried by this type.
            Return Nothing
        End Get
        Set(value As clMimevelField())
        End Set
    End Property

    <JsonProperty("customfields"), XmlElementAttribute(ElementName:="customfield")>
    Public Overloads Overrides Property CustomFields As clCustomField()
        Get
            Return MyBase.CustomFields
        End Get
        Set(ByVal value As clCustomField())
            MyBase.CustomFields = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(oSettings As clOpenDataSettings, oRow As clRowData)
        MyBase.New(oSettings, oRow)
        ' The entity is copied from the row's table so that TableID can later be resolved from it.
        Entity = oRow.Table.Entity
    End Sub

    Protected Overrides Sub SetReferences(oSettings As clOpenDataSettings, ByRef oRow As clRowData, Optional riTarget As clRowIdentifier = Nothing,
                       Optional strOpendataUser As String = Nothing)
        If riTarget Is Nothing Then
            Throw New clOpenDataException(_T("CustomObject ohne Zielobjekt können nicht angelegt werden", Nothing))
        End If
        Dim target As JoinMapEntry
        target = oRow.Table.GetPossibleJoin(riTarget.Table)
        If Not target Is Nothing Then
            ' The join side whose field name starts with this row's table id is the one written;
            ' any other case writes the second side.
            If target.Field1.StartsWith(oRow.TableID) Then
                oRow.SetFieldData(target.Field1, riTarget.Key, False)
                ' Owner columns ending in 999 are skipped and keep their current data.
                If Not target.Owner1.EndsWith("999") Then
                    oRow.SetFieldData(target.Owner1, riTarget.Owner, False)
                End If
            Else
                oRow.SetFieldData(target.Field2, riTarget.Key, False)
                If Not target.Owner2.EndsWith("999") Then
                    oRow.SetFieldData(target.Owner2, riTarget.Owner, False)
                End If
            End If
        Else
            Throw New clOpenDataException(_TF("Kein Join Entry vom CustomObject (Tablle: {0}) zum Target (Tabelle: {1}) vorhanden", Entity, riTarget.Table.Entity))
        End If
    End Sub

End Class

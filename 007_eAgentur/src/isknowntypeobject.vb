Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' Records per-row field changes as two parallel lists, old values and new values, each entry keyed
''' by a row identifier's WebFullID. It serializes itself by hand under a "changes" root, can be
''' applied to a data block, can be checked against one field change, and can be turned into display
''' entries.
''' </summary>
Public Class clChangedData
    Implements System.Xml.Serialization.IXmlSerializable

    ''' <summary>
    ''' Because the class implements IXmlSerializable, XmlSerializer calls WriteXml and ReadXml
    ''' instead of these array attributes, and the "old" and "new" element names come from WriteXml.
    ''' </summary>
    <XmlArrayAttribute("old")> Public Property OldData As List(Of clChange) = New List(Of clChange)
    <XmlArrayAttribute("new")> Public Property NewData As List(Of clChange) = New List(Of clChange)

    ''' <summary>
    ''' Finds or creates a clChange for the target in both lists, then a clChangedField for the
    ''' field in both. A repeated call for the same row and field overwrites both stored values with
    ''' the latest pair rather than keeping the first old value.
    ''' </summary>
    Public Sub AddChangedField(riTarget As clRowIdentifier, oOldData As clRowData.clFieldData, oNewData As clRowData.clFieldData)

        ' An aliased identifier is rebuilt as a plain one from the same key, owner and table ID,
        ' so the WebFullID used for matching comes from a plain identifier.
        If (TypeOf (riTarget) Is clRowIdentifierWithAlias) Then riTarget = New clRowIdentifier(riTarget.Key, riTarget.Owner, riTarget.TableID)

        ' Check if change for identifier already exist
        Dim nChangedEntity As clChange = OldData.Find(Function(oChange) oChange.Key = riTarget.WebFullID)
        Dim oNewEntity As clChange = NewData.Find(Function(oChange) oChange.Key = riTarget.WebFullID)

        ' Missing entries are created on both sides, so a key added here is present in both lists.
        If nChangedEntity Is Nothing Then
            nChangedEntity = New clChange(riTarget)
            OldData.Add(nChangedEntity)
        End If

        If oNewEntity Is Nothing Then
            oNewEntity = New clChange(riTarget)
            NewData.Add(oNewEntity)
        End If

        ' Speziell für Objekte
        Dim oOldField As clChangedField = nChangedEntity.Changes.Find(Function(oChangedField) oChangedField.FieldID = oOldData.FieldID)
        Dim oNewField As clChangedField = oNewEntity.Changes.Find(Function(oChangedField) oChangedField.FieldID = oNewData.FieldID)

        If oOldField Is Nothing Then
            oOldField = New clChangedField() With {.FieldID = oOldData.FieldID}
            nChangedEntity.Changes.Add(oOldField)
        End If

        If oNewField Is Nothing Then
            oNewField = New clChangedField() With {.FieldID = oOldData.FieldID}
            oNewEntity.Changes.Add(oNewField)
        End If

        oOldField.Value = oOldData.Value
        oNewField.Value = oNewData.Value

    End Sub

    ''' <summary>
    ''' Empty input yields an empty instance. Otherwise the cached serializer, set up with root
    ''' "changes" and clChange as an extra type, hands the reader to ReadXml.
    ''' </summary>
    Public Shared Function CreateFromXML(strXML As String) As clChangedData

        If IsNotEmpty(strXML) Then

            Dim oSerializer As System.Xml.Serialization.XmlSerializer = GetCachedXmlSerializer(GetType(clChangedData), Nothing, {GetType(clChange)}, New XmlRootAttribute("changes"), Nothing, Nothing)
            Return CType(oSerializer.Deserialize(New clXmlStringReader(strXML)), clChangedData)

        Else
            Return New clChangedData()
        End If

    End Function

    ''' <summary>
    ''' Uses the same serializer settings as CreateFromXML, so the output round-trips through it.
    ''' The result is indented UTF-8 text with no XML declaration.
    ''' </summary>
    Public Function GetXml() As String
        Dim settings As New XmlWriterSettings
        settings.Encoding = Encoding.UTF8
        settings.Indent = True
        settings.OmitXmlDeclaration = True

        Using stream As New IO.MemoryStream,
              writer As XmlWriter = XmlWriter.Create(stream, settings)

            Dim ns As New XmlSerializerNamespaces()
            ' Mapping the empty prefix to the empty namespace keeps the default xsi and xsd
            ' declarations off the root.
            ns.Add("", "")

            GetCachedXmlSerializer(GetType(clChangedData), Nothing, {GetType(clChange)}, New XmlRootAttribute("changes"), Nothing, Nothing).Serialize(writer, Me, ns)
            Return settings.Encoding.GetString(stream.ToArray())
        End Using
    End Function

    ''' <summary>
    ''' ReadXml relies on the "old" and "new" wrapper names to decide which list the following
    ''' change elements belong to.
    ''' </summary>
    Public Sub WriteXml(writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
        writer.WriteStartElement("old")
        For Each oChange As clChange In OldData
            oChange.WriteXml(writer)
        Next

        writer.WriteEndElement()

        writer.WriteStartElement("new")
        For Each oChange As clChange In NewData
            oChange.WriteXml(writer)
        Next
        writer.WriteEndElement()
    End Sub

    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads as a small state machine. The names "old" and "new" switch the target list, any other
    ''' start element is parsed as a clChange, and end elements are stepped over. The loop runs to
    ''' EOF rather than stopping at the closing root tag.
    ''' </summary>
    Public Sub ReadXml(reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml

        Dim ReadOld As Boolean = False

        Me.OldData = New List(Of clChange)
        Me.NewData = New List(Of clChange)

        ' Moves off the root start element so the loop begins at its content.
        reader.Read()

        Do Until reader.EOF

            ' The name test also matches the closing "old" and "new" tags, which then only advance
            ' the reader.
            If reader.Name = "new" Then
                ReadOld = False
                reader.Read()
            ElseIf reader.Name = "old" Then
                ReadOld = True
                reader.Read()
            ElseIf reader.NodeType = XmlNodeType.Element Then

                Dim NewChange As New clChange()
                ' clChange.ReadXml consumes its element, including a matching closing tag, so the
                ' loop continues at the next sibling.
                NewChange.ReadXml(reader)

                If ReadOld Then
                    Me.OldData.Add(NewChange)
                Else
                    Me.NewData.Add(NewChange)
                End If
            ElseIf reader.NodeType = XmlNodeType.EndElement Then
                reader.ReadEndElement()
                reader.Read()
            Else
                reader.Read()
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Only the new side is applied. Each key is turned back into a row identifier and the row is
    ''' fetched from the data block. Every changed field is set on that row, and all rows go into
    ''' one bulk that is saved once in a session for the case's target.
    ''' </summary>
    Friend Sub ApplyChangedData(oDataBlock As clDataBlock, oCase As clCase)

        Dim oRowBulk As New clRowObjectsBulk

        For Each oNewData As clChange In NewData
            Dim oData As clRowData = oDataBlock.QueryRow(clRowIdentifier.DeSerializeWebFullID(oNewData.Key), False)
            ' A row keyed "new" in any letter case is still to be created. It gets the data
            ' block's default key for its table and owner and is marked for adding before its
            ' fields are set.
            If EqualsCI(oData.Key, "new") Then
                oData.Key = oDataBlock.GetDefaultKey(oData.TableID, oData.Owner)
                oData.Status = clRowData.enRowStatus.enPreparedForAdding
            End If

            For Each oChangedField As clChangedField In oNewData.Changes
                oData.SetFieldData(New clRowData.clFieldData(oChangedField.FieldID, oChangedField.Value))
            Next

            oData.SaveBulk(oRowBulk)

        Next

        oRowBulk.Save(oDataBlock, Nothing, Nothing, True, New clDataBlock.clSaveSession(oCase.Target, oCase))

    End Sub

    ''' <summary>
    ''' Returns True only if a new change for riData holds the new value and the old side either has
    ''' no entry for that key or holds the old value. Values are compared as text. Example: new
    ''' entry K with field F = "5" and no old entry for K gives True when oNewData.XmlValue is "5".
    ''' If no new entry has key K, both flags stay False and the result is False.
    ''' </summary>
    Friend Function ChangeOk(riData As clRowIdentifier, oOldData As clRowData.clFieldData, oNewData As clRowData.clFieldData) As Boolean
        Dim bolOldData As Boolean = False
        Dim bolNewData As Boolean = False

        For Each oNewChange As clChange In NewData
            If oNewChange.Key = riData.WebFullID Then
                Dim oOldChange As clChange = OldData.Find(Function(oChange) oChange.Key = oNewChange.Key)

                For Each oChangedField As clChangedField In oNewChange.Changes
                    If oChangedField.FieldID = oNewData.FieldID AndAlso String.Equals(oChangedField.ValueString, oNewData.XmlValue) Then
                        bolNewData = True
                    End If
                Next

                If oOldChange IsNot Nothing Then
                    For Each oChangedField As clChangedField In oOldChange.Changes
                        If oChangedField.FieldID = oOldData.FieldID AndAlso String.Equals(oChangedField.ValueString, oOldData.XmlValue) Then
                            bolOldData = True
                        End If
                    Next
                Else
                    bolOldData = True
                End If

            End If
        Next

        If bolOldData Then
            Return bolNewData
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Yields one entry per new change, paired with the old change of the same key or Nothing. It
    ''' then adds one entry for each old change with no new counterpart, paired with Nothing.
    ''' </summary>
    Public Function GetChangeEntries(oDataBlock As clDataBlock) As List(Of clChangeEntry)
        Dim oList As New List(Of clChangeEntry)

        For Each oNewChange As clChange In NewData

            oList.Add(New clChangeEntry(oDataBlock, clRowIdentifier.DeSerializeWebFullID(oNewChange.Key), OldData.Find(Function(oChange) oChange.Key = oNewChange.Key), oNewChange))

        Next

        For Each oOldChange In OldData.Where(Function(oChange) NewData.Find(Function(oNewChange) oChange.Key = oNewChange.Key) Is Nothing)
            oList.Add(New clChangeEntry(oDataBlock, clRowIdentifier.DeSerializeWebFullID(oOldChange.Key), oOldChange, Nothing))
        Next

        Return oList

    End Function

    ''' <summary>
    ''' One changed row. Key holds the WebFullID, Entity is the table's entity name and serves as
    ''' the XML element name, and Changes lists the fields.
    ''' </summary>
    Public Class clChange
        Implements System.Xml.Serialization.IXmlSerializable

        <XmlArrayItem> Public Property Entity As String

        <XmlAttribute>
        Public Property Key As String

        <XmlArray> Public Property Changes As List(Of clChangedField) = New List(Of clChangedField)

        Public Sub New()
        End Sub

        Public Sub New(riTarget As clRowIdentifier)
            Key = riTarget.WebFullID
            Entity = TableMap(riTarget.TableID).Entity
        End Sub

        Public Sub WriteXml(writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
            writer.WriteStartElement(Entity)
            writer.WriteAttributeString("key", String.Empty, Key)
            For Each oChangedField As clChangedField In Changes
                oChangedField.WriteXml(writer)
            Next
            writer.WriteEndElement()
        End Sub

        ''' <summary>
        ''' If the current node's name is not a known entity, the reader steps into it as a wrapper
        ''' first. It then takes the entity name and key and reads each following child whose name
        ''' starts with "_" as a field. It stops at the first node whose name does not.
        ''' </summary>
        Public Sub ReadXml(reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml

            If IsEmpty(TableMap.TableIDbyEntity(reader.Name)) Then reader.ReadStartElement()

            Me.Entity = reader.Name
            Me.Key = reader.GetAttribute("key")
            ' For an empty element such as <Entity key="1"/> this lands on the node after it, so
            ' Changes stays empty.
            reader.Read()

            While reader.NodeType = XmlNodeType.Whitespace
                reader.Read()
            End While

            ' clChangedField.ReadXml reads through the field's end tag, so each pass moves
            ' forward. Whitespace is skipped before the name is tested again.
            Do Until Not reader.Name.StartsWith("_"c)

                If reader.Name.StartsWith("_"c) AndAlso reader.NodeType = XmlNodeType.Element Then
                    Dim nChange As New clChangedField
                    nChange.ReadXml(reader)
                    Changes.Add(nChange)
                End If

                While reader.NodeType = XmlNodeType.Whitespace
                    reader.Read()
                End While

            Loop

            While reader.NodeType = XmlNodeType.Whitespace
                reader.Read()
            End While

            ' The closing tag is consumed only if it belongs to this entity, leaving any other end
            ' tag to the caller's loop.
            If reader.NodeType = XmlNodeType.EndElement AndAlso reader.Name = Entity Then
                reader.ReadEndElement()
            End If

        End Sub

        Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
            Return Nothing
        End Function
    End Class

    Public Class clChangedField
        Implements System.Xml.Serialization.IXmlSerializable

        <XmlIgnore> Public Property FieldID As String

        ''' <summary>
        ''' Fields known to FieldMap are formatted through clFieldData's XML value, and unknown ones
        ''' fall back to MakeText.
        ''' </summary>
        <XmlText> Public Property ValueString As String
            Get
                If IsNotEmpty(FieldID) AndAlso FieldMap.ContainsKey(FieldID) Then
                    Return New clRowData.clFieldData(FieldID, Value).XmlValue
                Else
                    Return MakeText(Value)
                End If
            End Get
            Set(value As String)
                ' Parsing uses the current FieldID, so FieldID must be set before ValueString, as
                ' ReadXml does.
                Dim nData As New clRowData.clFieldData(FieldID, Nothing) With {.XmlValue = value}
                Me.Value = nData.Value
            End Set
        End Property

        Public Property Value As Object

        Public Sub WriteXml(writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
            writer.WriteStartElement("_" & FieldID)
            writer.WriteString(ValueString)
            writer.WriteEndElement()
        End Sub

        Public Sub ReadXml(reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
            If reader.Name.StartsWith("_"c) Then
                ' TrimStart removes every leading underscore, not just the one WriteXml added, so
                ' an ID starting with "_" is read back without it.
                FieldID = reader.Name.TrimStart("_"c)
                ValueString = reader.ReadElementContentAsString()
            End If
        End Sub

        Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns Nothing when FieldID is empty.
        ''' </summary>
        Public Function GetFieldData() As clRowData.clFieldData
            If IsNotEmpty(FieldID) Then
                Return New clRowData.clFieldData(FieldID, Value)
            Else
                Return Nothing
            End If
        End Function

    End Class

    ''' <summary>
    ''' One grid row pairing a record's old and new clChange. ColumnStyle defines the visible
    ''' columns, and NoColumn hides the raw data.
    ''' </summary>
    Public Class clChangeEntry
        Inherits clManagedClass

        Public Sub New()
        End Sub

        Public Sub New(oDataBlock As clDataBlock, oIdentifier As clRowIdentifier, oOldData As clChange, oNewData As clChange)
            MyBase.New(oDataBlock)
            riData = oIdentifier
            Me.OldData = oOldData
            Me.NewData = oNewData
            mstrCaption = oDataBlock.GetRecordCaption(oIdentifier)
        End Sub

        <NoColumn> Public Property OldData As clChange
        <NoColumn> Public Property NewData As clChange
        <NoColumn> Public ReadOnly Property Identifier As clRowIdentifier
            Get
                Return riData
            End Get
        End Property

        <ColumnStyle(" ", "", -1, "", Width:=25)>
        Public ReadOnly Property Icon As Image
            Get
                If riData IsNot Nothing AndAlso IsNotEmpty(riData.Table.Icon) Then
                    Return IconStore.GetImage(riData.Table.Icon, 16, clIconStore.enIconState.NormalIcon)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        <ColumnStyle("Bezeichner", "", -1, "", Width:=145)> Public ReadOnly Property Caption As String
            Get
                Return mstrCaption
            End Get
        End Property

        ''' <summary>
        ''' Each field adds "name: value" with no separator, so two fields give text like "Name:
        ''' ACity: B".
        ''' </summary>
        <ColumnStyle("alte Daten", "", -1, "", Width:=155)> Public ReadOnly Property OldDataCaption As String
            Get

                If OldData Is Nothing Then
                    Return _T("Keine Daten", Nothing)
                Else
                    Dim oSB As New Text.StringBuilder
                    For Each oChange As clChangedField In OldData.Changes
                        oSB.AppendFormat("{0}: {1}", oChange.GetFieldData().Field.FriendlyName, oChange.Value)
                    Next

                    Return oSB.ToString()
                End If
            End Get
        End Property

        <ColumnStyle("Neue Daten", "", -1, "", Width:=155)> Public ReadOnly Property NewDataCaption As String
            Get
                If NewData Is Nothing Then
                    Return _T("Keine Daten", Nothing)
                Else
                    Dim oSB As New Text.StringBuilder
                    For Each oChange As clChangedField In NewData.Changes
                        oSB.AppendFormat("{0}: {1}", oChange.GetFieldData().Field.FriendlyName, oChange.Value)
                    Next

                    Return oSB.ToString()
                End If
            End Get
        End Property

        ''' <summary>
        ''' Builds two ready in-memory rows for the same identifier, one from the old and one from
        ''' the new fields, and lets clMergeConflict diff them. The dialog opens only if the diff
        ''' has at least one field.
        ''' </summary>
        Public Sub ShowChanges()

            If OldData IsNot Nothing AndAlso NewData IsNot Nothing Then

                Dim oOldData As New clRowData(riData)
                oOldData.Status = clRowData.enRowStatus.enReady

                For Each oChangedField As clChangedField In OldData.Changes
                    oOldData.SetFieldData(oChangedField.GetFieldData)
                Next

                Dim oNewData As New clRowData(riData)
                oNewData.Status = clRowData.enRowStatus.enReady

                For Each oChangedField As clChangedField In NewData.Changes
                    oNewData.SetFieldData(oChangedField.GetFieldData)
                Next

                Dim oMergeConflict As New clMergeConflict(DataBlock, oOldData, oNewData, clMergeConflict.enConflictType.enMergeForChangeRequest)
                Dim oDiffRow As clRowData = oMergeConflict.DiffWithServerValues()

                If oDiffRow.ToFieldDataArray.Count > 0 Then
                    Dim oForm As New frmConflictManager
                    ' The dialog is view-only: solving, apply-to-all and record merging are
                    ' disabled or hidden before it opens.
                    oForm.Init(New List(Of clMergeConflict)({oMergeConflict}), True, _T("Unterschiede anzeigen", Nothing), _T("", Nothing))
                    oForm.btnSolve.Enabled = False
                    oForm.btnSolve.Visible = False
                    oForm.chkUseForAll.Visible = False
                    oForm.RecordMerge.Enabled = False
                    oForm.Text = _T("Unterschied zu meinen Daten", Nothing)
                    oForm.ShowDialog()
                End If
            Else
                ' Reached when either side is missing, including the entries GetChangeEntries
                ' creates for old changes without a new counterpart.
                ShowInfo(_T("Keine Daten vorhanden", Nothing), _T("Es liegen keine Daten vor, diese Ñnderungen sind fehlerhaft.", Nothing))
            End If

        End Sub

        Private riData As clRowIdentifier
        Dim mstrCaption As String
    End Class

End Class

Public Class clDataChangeEvent_Damages
    Inherits clDataChangeEventMgr.clMessage

    ''' <summary>
    ''' When the new row holds S16R7 and the data block knows S16H0, the first xtbl.RI row whose
    ''' R7000 equals S16R7 supplies R76H0, which is copied into S16H0. The row is then saved at
    ''' once. Without a match the row is left unchanged, and the result is Nothing either way.
    ''' </summary>
    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object

        ' Eintrag direkt speichern, es wird also selbst gespeichert, wenn ein Feld gesetzt wurde

        ' Wird vor dem Speichern des Datensatzes aufgerufen
        If oRowNew.Fields.Contains(FieldMap("S16R7")) AndAlso DataBlock.FieldMap.ContainsKey("S16H0") Then
            ' Get the meldestelle attached to the selected sachbearbeiterR7000 with the given user
            Dim oQuery As New clSQLQueryNew(xtbl.RI.Table, enSqlFlags.None)

            oQuery.Where.AddSimplePart("R7000", oRowNew.FieldData("S16R7", Nothing).ValueString)

            Dim oRow As clRowData = oQuery.GetFirstRowData(DataBlock)

            If oRow IsNot Nothing Then
                oRowNew.SetFieldData("S16H0", oRow.FieldData("R76H0", Nothing).ValueString, False)

                ' Wir lassen es hier darauf ankommen, dass es gespeichert werden kann.
                oRowNew.Save(DataBlock, Nothing, Nothing)
            End If

        End If

        Return Nothing

    End Function
End Class

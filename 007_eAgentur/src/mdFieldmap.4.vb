' Field-map entries compute a default display width, lazily create a format provider, and copy
' their metadata into clones or display-only fields. They also write edited metadata back to
' Config_FL_FieldMap, optionally after resetting it from the default XML field list, and serialize
' themselves as XML attributes. Equality and hashing of entries rest on FieldID alone.
' JoinMapCollection removes duplicate joins by a composite string key. TableMap is a dictionary of
' table entries keyed by table ID that turns lookup failures into TableNotFoundException and
' offers linear searches by entity, token or SQL table name.
Imports System.Text.RegularExpressions
Imports System.Xml
Imports eAgentur

Namespace Global.garveLin

Partial Public Module mdFieldmap
    Partial Public Class FieldMap
        Inherits Dictionary(Of String, Entry)

        Partial Public Class Entry
            Implements ISQLEx

            ''' <summary>
            ''' With a positive TypicalLength the width is that many widths of the character "X",
            ''' e.g. TypicalLength 10 with an X width of 7 pixels gives 70. Otherwise a per-type
            ''' minimum is chosen and then widened so the friendly name fits with 28 pixels to
            ''' spare.
            ''' </summary>
            Public Function GetDefaultWidth() As Integer
                If TypicalLength > 0 Then
                    ' A Static local in an instance method is kept per Entry instance, so the X
                    ' width is measured once on the first call that takes this branch and reused
                    ' afterwards; later font changes do not alter it for that instance.
                    Static nXWidth As Integer = TextRenderer.MeasureText("X", If(GetMainForm() Is Nothing, SystemFonts.DefaultFont, GetRunningMainForm().Font)).Width
                    Return TypicalLength * nXWidth
                Else
                    ' The cases assign the implicit return variable GetDefaultWidth, which the
                    ' final line reads back as the lower bound; memo, string and unlisted types
                    ' all get 100.
                    Select Case FieldType
                        Case enFieldType.enMemo
                            GetDefaultWidth = 100
                        Case enFieldType.enAutoCounterInt, enFieldType.enAutoCounterXP
                            GetDefaultWidth = MAX_SIZE_OWNER_FIELD
                        Case enFieldType.enBool
                            GetDefaultWidth = 20
                        Case enFieldType.enDate, enFieldType.enTimeStamp
                            GetDefaultWidth = 65
                        Case enFieldType.enInt, enFieldType.enFloat
                            GetDefaultWidth = MAX_SIZE_OWNER_FIELD
                        Case enFieldType.enString
                            GetDefaultWidth = 100
                        Case Else
                            GetDefaultWidth = 100
                    End Select
                    ' Example: a date field whose name measures 50 pixels yields Max(50 + 28, 65)
                    ' = 78.
                    Return Math.Max(TextRenderer.MeasureText(FriendlyName, If(GetMainForm() Is Nothing, SystemFonts.DefaultFont, GetRunningMainForm().Font)).Width + 28, GetDefaultWidth)
                End If
            End Function


            ''' <summary>
            ''' Gibt den FormatProvider zur aktuellen Zelle zurück
            ''' </summary>
            Public Function Format() As clFormatProvider
                ' Created on the first call and cached, so every later call on this entry returns
                ' the same provider instance.
                If moFormatProvider Is Nothing Then moFormatProvider = New clFormatProvider(Me)
                Return moFormatProvider
            End Function

            Public Function Clone() As Entry
                ' The constructor gets only ID, real name, type and table, with the rest passed as
                ' Nothing; all other metadata comes from CopyInto, so a property not assigned
                ' there is not carried into the clone.
                Dim oClone As New Entry(FieldID, RealFieldName, FieldType, Table, Nothing, Nothing, Nothing, Nothing, Nothing)
                CopyInto(oClone)
                Return oClone
            End Function

            Friend Function CreateDisplayOnlyField() As clDisplayField
                ' Same construction as Clone, but the result is a clDisplayField, a subclass of
                ' Entry.
                Dim newDispField As New clDisplayField(FieldID, RealFieldName, FieldType, Table)
                CopyInto(newDispField)
                Return newDispField
            End Function

            ''' <summary>
            ''' Plain assignments, so ConnectedField and Owner in the target refer to the same
            ''' objects as in the source. FieldID, RealFieldName, FieldType and Table are not
            ''' touched here and must already be set by the target's constructor.
            ''' </summary>
            Public Sub CopyInto(oTargetFieldmapEntry As Entry)
                oTargetFieldmapEntry.ConnectedField = Me.ConnectedField
                oTargetFieldmapEntry.TypicalLength = TypicalLength
                oTargetFieldmapEntry.Owner = Owner
                oTargetFieldmapEntry.FriendlyName = FriendlyName
                oTargetFieldmapEntry.FieldFormat = FieldFormat
                oTargetFieldmapEntry.Group = Group
                oTargetFieldmapEntry.Deprecated = Deprecated
                oTargetFieldmapEntry.Parameters = Parameters
                oTargetFieldmapEntry.ReplicationDate = ReplicationDate
                oTargetFieldmapEntry.ModifiedBy = ModifiedBy
                oTargetFieldmapEntry.WebFieldName = WebFieldName ' wichtig z.B. für Listen mit Mandantenfiedmap Feldern
                oTargetFieldmapEntry.Comment = Comment
                oTargetFieldmapEntry.Size = Size
            End Sub

            ''' <summary>
            ''' Validation is a match against the shared goFieldIdPattern regex.
            ''' </summary>
            Public Shared Function IsValidFieldID(strFieldID As String) As Boolean
                Return goFieldIdPattern.IsMatch(strFieldID)
            End Function

            ''' <summary>
            ''' Update in Backend-Datenbank. Achtung: Systemberechtigung erforderlich!
            ''' </summary>
            Public Sub Update(ExecLayer As clExecLayer)
                ' The right check comes before the statement, so the update is only issued once
                ' that check has returned.
                clDataEngine.RequiresFieldmapChangeRight()
                ' Only friendly name, group, parameters and format are written, matched by
                ' FL_FieldID; TypicalLength, Comment and other in-memory changes are not persisted
                ' by this call.
                ExecLayer.ExecuteWithParameters("UPDATE Config_FL_FieldMap SET FL_FriendlyName = @FriendlyName, FL_Group = @Group, FL_Parameters = @Parameters, FL_Format = @Format WHERE FL_FieldID = @FieldID",
                                                 {DBLayer.NewParameter("FieldID", FieldID),
                                                  DBLayer.NewParameter("FriendlyName", MakeText(FriendlyName)),
                                                  DBLayer.NewParameter("Group", MakeText(Group)),
                                                  DBLayer.NewParameter("Parameters", MakeText(Parameters)),
                                                  DBLayer.NewParameter("Format", MakeText(FieldFormat))}, True, 0)
            End Sub

            Public Function GetDefaultParameters() As String
                ' Reads the Parameters attribute of the default Field element with this ID; First
                ' throws InvalidOperationException when no such element exists, whereas
                ' UpdateWithDefaults simply returns in that case.
                Return (From fld In GetFMEntries2().Descendants("Field") Where fld.@ID = FieldID Select fld.@Parameters).First()
            End Function

            Public Sub UpdateWithDefaults(ExecLayer As clExecLayer)
                ' When no default element has this ID, nothing changes in memory and no database
                ' write happens.
                Dim fldEntry As XElement = (From fld In GetFMEntries2().Descendants("Field") Where fld.@ID = FieldID).FirstOrDefault
                If fldEntry Is Nothing Then Exit Sub
                ' An attribute absent from the element reads as Nothing through the @ axis and
                ' still overwrites the current value.
                Me.Parameters = fldEntry.@Parameters
                Me.Group = fldEntry.@Group
                Me.FriendlyName = fldEntry.@FriendlyName
                Me.FieldFormat = fldEntry.@Format
                ' Goes through Update, so resetting to defaults needs the same fieldmap-change
                ' right.
                Update(ExecLayer)
            End Sub

            ' Über Feldmap-Daten auf JoinMap-Daten zugreifen
            Friend Function GetJoin() As JoinMapEntry
                ' Returns the first join of the owning table, in JoinMap enumeration order, that
                ' involves this field. A match on Field2 is returned through Reverse instead of as
                ' stored. Nothing is returned when no join involves the field.
                For Each oJoinMapEntry As JoinMapEntry In Table.JoinMap
                    If oJoinMapEntry.Field1 = FieldID Then
                        GetJoin = oJoinMapEntry
                        Exit Function
                    ElseIf oJoinMapEntry.Field2 = FieldID Then
                        GetJoin = oJoinMapEntry.Reverse
                        Exit Function
                    End If
                Next
                GetJoin = Nothing
            End Function

            'Wurde von clSearchNode hierher verschoben
            Friend Function AddFieldMapAttributes(oXMl As XmlDocument, oFieldNode As XmlNode, Optional colAdditionalAttributes As List(Of XmlAttribute) = Nothing) As XmlNode

                With oFieldNode
                    ' Mandatory attributes come first, with Type written as the enum's integer
                    ' text. ConnectedField is added only when its ID is non-empty, and
                    ' TypicalLength only when it differs from -1. Parameters uses
                    ' ParametersOriginal rather than Parameters.
                    .Attributes.Append(oXMl.CreateAttribute("ID")).InnerText = FieldID

                    .Attributes.Append(oXMl.CreateAttribute("Type")).InnerText = MakeText(MakeInt(FieldType))
                    .Attributes.Append(oXMl.CreateAttribute("Format")).InnerText = FieldFormat
                    .Attributes.Append(oXMl.CreateAttribute("FriendlyName")).InnerText = FriendlyName
                    .Attributes.Append(oXMl.CreateAttribute("RealName")).InnerText = Me.RealFieldName
                    If Not Me.ConnectedField Is Nothing AndAlso Not IsEmpty(Me.ConnectedField.FieldID) Then
                        .Attributes.Append(oXMl.CreateAttribute("ConnectedField")).InnerText = Me.ConnectedField.FieldID
                    End If

                    If TypicalLength <> -1 Then
                        .Attributes.Append(oXMl.CreateAttribute("TypicalLength")).InnerText = MakeText(TypicalLength)
                    End If
                    If Not String.IsNullOrEmpty(ParametersOriginal) Then
                        .Attributes.Append(oXMl.CreateAttribute("Parameters")).InnerText = ParametersOriginal
                    End If

                    If Not String.IsNullOrEmpty(Group) Then
                        .Attributes.Append(oXMl.CreateAttribute("Group")).InnerText = Group
                    End If

                    If Not String.IsNullOrEmpty(Comment) Then
                        .Attributes.Append(oXMl.CreateAttribute("Comment")).InnerText = Comment
                    End If
                    If colAdditionalAttributes IsNot Nothing Then
                        ' Caller-supplied attributes are appended last; they must be created by
                        ' oXMl, since XmlAttributeCollection.Append rejects attributes from
                        ' another document.
                        colAdditionalAttributes.ForEach(Sub(oAttr) .Attributes.Append(oAttr))
                    End If
                End With
                Return oFieldNode
            End Function

            Friend Function ProxyField() As Entry
                If IsTableProxyField Then
                    ' The last five characters of ParametersOriginal are taken as a field ID and
                    ' looked up in the global FieldMap; non-proxy fields return Nothing.
                    Return mdGlobals.FieldMap.Item(mdToolsPrivate.Right(ParametersOriginal, 5))
                End If
                Return Nothing
            End Function

            ''' <summary>
            ''' Equality depends only on FieldID, matching GetHashCode. A clone with different
            ''' metadata, or a clDisplayField with the same ID, therefore counts as equal and
            ''' collapses to one key in dictionaries and hash sets.
            ''' </summary>
            Public Overrides Function Equals(obj As Object) As Boolean
                If Not TypeOf obj Is Entry Then Return False
                If Me.FieldID = DirectCast(obj, Entry).FieldID Then Return True
                Return False
            End Function

            Public Overrides Function GetHashCode() As Integer
                Return Me.FieldID.GetHashCode
            End Function


        End Class

        Public Class FieldNotFoundException
            Inherits Exception

            Public Sub New(text As String)
                MyBase.New(text)
            End Sub
        End Class


    End Class

    ''' <summary>
    ''' Display-only subclass of Entry whose constructor forwards to the base constructor, passing
    ''' Nothing for the last two base parameters.
    ''' </summary>
    Friend Class clDisplayField
        Inherits FieldMap.Entry
        Public Sub New(FieldID As String, RealFieldName As String, FieldType As enFieldType, Table As TableMap.Entry, Optional Parameters As String = Nothing, Optional FriendlyName As String = Nothing, Optional Group As String = Nothing)
            MyBase.New(FieldID, RealFieldName, FieldType, Table, Parameters, FriendlyName, Group, Nothing, Nothing)
        End Sub

    End Class

    Public Class JoinMapCollection
        Implements IEnumerable(Of JoinMapEntry)

        ''' <summary>
        ''' Keyed by the composite string from MakeKey; enumeration yields the dictionary's values.
        ''' </summary>
        Private moJoinMapList As New Dictionary(Of String, JoinMapEntry)

        Public Sub Add(oEntry As JoinMapEntry)
            ' Assigning through the indexer instead of calling Add means a join with the same key
            ' replaces the stored one rather than throwing.
            moJoinMapList(MakeKey(oEntry)) = oEntry
        End Sub

        Private Function MakeKey(oEntry As JoinMapEntry) As String
            ' Example: fields A and B, owners x and y, flags True, False, False give
            ' "A_x__B_y_True_False_False"; a join with its sides swapped gets a different key and
            ' is kept separately.
            Return oEntry.Field1 & "_" & oEntry.Owner1 & "__" & oEntry.Field2 & "_" & oEntry.Owner2 & "_" &
                   oEntry.UseForUI.ToString() & "_" & oEntry.IsReference.ToString() & "_" & oEntry.BlockDelete.ToString()
        End Function

        Public Function GetEnumerator() As IEnumerator(Of JoinMapEntry) Implements IEnumerable(Of JoinMapEntry).GetEnumerator
            Return moJoinMapList.Values.GetEnumerator()
        End Function

        Public Function GetEnumerator_IEnumerable() As IEnumerator
            Return moJoinMapList.Values.GetEnumerator
        End Function

        Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Me.GetEnumerator_IEnumerable
        End Function

    End Class

    Public Class TableNotFoundException
        Inherits Exception

        Sub New(strTableID As String)
            MyBase.New("Die Tabelle " & strTableID & " existiert nicht in der Fieldmap!")
        End Sub
    End Class

    Partial Public Class TableMap
        Inherits Dictionary(Of String, TableMap.Entry)

        ''' <summary>
        ''' These table-ID groups are instance arrays created per TableMap; CaseTables refers to the
        ''' same array object as TagTables, so changing an element in one changes the other.
        ''' </summary>
        Public ObjectTables() As String =
            {"10", "20", "50", "13", "11", "S0", "S7"}

        Public PersonTables() As String = {"10", "50", "13", "11", "B0"}

        <Obsolete("Alte Ereignistabellen sind irgendwann komplett obsolete")>
        Public EventTables() As String = {"72", "70", "71", "7A"}

        Public DocumentTables() As String = {"27", "28", "55"}

        Public TagTables() As String = {"B0", "10", "80", "20", "50", "21", "08"}

        Public CaseTables() As String = TagTables

        Public AccountingMandatorTables() As String = {"21", "2A", "23"}

        Default Public Overloads Property Item(strTableID As String) As Entry
            Get
                ' Any failure of the base lookup, including a missing or Nothing key, is rethrown
                ' as TableNotFoundException naming the requested ID.
                Try
                    Return MyBase.Item(strTableID)
                Catch ex As Exception
                    Throw New TableNotFoundException(strTableID)
                End Try
            End Get
            Set(value As Entry)
                ' The setter adds or replaces without any check.
                MyBase.Item(strTableID) = value
            End Set
        End Property

        Public Function GetEntryOrDefault(strTableID As String, Optional oDefaultValue As Entry = Nothing) As Entry
            Dim oEntry As Entry = Nothing
            ' Non-throwing counterpart to Item that returns the caller's default when the ID is
            ' absent.
            If Not MyBase.TryGetValue(strTableID, oEntry) Then Return oDefaultValue
            Return oEntry
        End Function

        Public Sub AddEntry(oEntry As Entry)
            ' Dictionary.Add throws ArgumentException when an entry with the same TableID already
            ' exists.
            MyBase.Add(oEntry.TableID, oEntry)
        End Sub

        ''' <summary>
        ''' Tabellen-ID für eine gegebene Entity holen
        ''' </summary>
        Public Function TableIDbyEntity(strEntity As String) As String
            ' Linear scan returning the first match in dictionary order, with "" meaning not
            ' found; the SQL-name variant below compares case-insensitively in the current
            ' culture.
            For Each oEntry As KeyValuePair(Of String, Entry) In Me
                If oEntry.Value.Entity = strEntity Then
                    Return oEntry.Value.TableID
                End If
            Next
            Return ""
        End Function

        Public Function TableIDbyShortCut(strShortCut As String) As String
            For Each oEntry As KeyValuePair(Of String, Entry) In Me
                If oEntry.Value.Token = strShortCut Then
                    Return oEntry.Value.TableID
                End If
            Next
            Return ""
        End Function

        Public Function TableIDbyFullName(strFullTableName As String) As String
            For Each oEntry As KeyValuePair(Of String, Entry) In Me
                If oEntry.Value.SQLTableName.Equals(strFullTableName, StringComparison.CurrentCultureIgnoreCase) Then
                    Return oEntry.Value.TableID
                End If
            Next
            Return ""
        End Function

        Public Function GetOwnerType(strTableID As String) As enOwnerType
            Return Me.Item(strTableID).OwnerType
        End Function

        Public Function GetSQLTableName(TableID As String) As String
            ' An unknown ID is retried as a shortcut token; if that also fails, "" reaches Item,
            ' which throws TableNotFoundException.
            If Not ContainsKey(TableID) Then
                TableID = TableIDbyShortCut(TableID)
            End If
            Return Item(TableID).SQLTableName
        End Function

    End Class


End Module
End Namespace

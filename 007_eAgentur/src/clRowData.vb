' Holds one database row as two parallel arrays: Fields lists the field-map entries and RawData
' holds the value at the same index, and clFieldList events keep both the same length. Identity
' (table, key, key2, owner) lives in the clRowIdentifier base and is refreshed whenever
' SetFieldData writes one of the table's special fields. Values read from the database stay
' undecoded until the first read or write, when DecodeRow decodes the whole array. Becoming
' enReady stores a snapshot in OriginalRow, which IsChanged compares against via Diff. Rows
' convert to and from a "row" XML element, clRowListDataReaderStream streams a reader as a rowset,
' and Save picks insert or update from Status.
Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports mimevel.common.Exceptions

<DebuggerDisplay("clRowData {Table.TableID}_{Owner}_{Key} changed={mChanged} status={Status} col1={Col1Text} col2={Col2Text}")>
Public Class clRowData
    Inherits clRowIdentifier
    Implements IEquatable(Of clRowIdentifier), IEquatable(Of clRowData), IComparable(Of clRowData), IDisposable

    ''' <summary>
    ''' enPartial is the default. On an enReady row, FieldData only logs an error for a field the
    ''' row lacks and returns a Nothing value instead of querying the database.
    ''' </summary>
    Public Enum enRowFillStyle
        enPartial = 0
        enFull = 1
    End Enum

    ''' <summary>
    ''' enEmpty is the starting state, and FieldData throws while the row has it. Switching to
    ''' enReady takes the OriginalRow snapshot. Save sends enPreparedForAdding rows to AddNewData
    ''' and enReady rows to UpdateData.
    ''' </summary>
    Public Enum enRowStatus
        enReady = 0
        enPreparedForAdding = 1
        enEmpty = 2
    End Enum

    ''' <summary>
    ''' GetSQL sends string values of these field IDs through the extended SQL encoder, and Diff
    ''' sends them through EncodeEx, instead of the plain encoder.
    ''' </summary>
    Friend Shared gmarrEncodeExFields As String() = {"91001", "91801", "90003", "C5809", "9E822", "62001", "98812", "90836", "7C816", "46800", "9S801", "78818", "10015", "93001", "C5813"}

    ''' <summary>
    ''' Adding and clearing raise SizeChanged, and RemoveAt raises ItemRemoved, so the owning row
    ''' can keep RawData aligned. These members are Overloads, which shadow List(Of T) members and
    ''' do not override them, so calls made through a List(Of Entry) reference raise no events.
    ''' </summary>
    Public Class clFieldList
        Inherits List(Of mdFieldmap.FieldMap.Entry)

        ''' <summary>
        ''' Raised once after any add, range add or clear. Never raised per item.
        ''' </summary>
        Public Event SizeChanged()
        ''' <summary>
        ''' Carries the index the item had before removal, so the handler knows where to start
        ''' shifting values left.
        ''' </summary>
        Public Event ItemRemoved(nIndex As Integer)

        Public Sub New()

        End Sub

        ''' <summary>
        ''' No handlers are attached while the constructor runs, so the events raised here reach
        ''' nobody. The owning row sizes its RawData later.
        ''' </summary>
        Public Sub New(oFields As clSQLQueryNew.clFieldList)
            Me.AddRange(oFields)
        End Sub

        Public Sub New(oFields As clRowData.clFieldList)
            Me.AddRange(oFields)
        End Sub

        ''' <summary>
        ''' Resolves each ID through the global field map and keeps the order of the input array.
        ''' </summary>
        Public Sub New(strFields As String())
            Me.AddRange(Array.ConvertAll(strFields, Function(strFieldID As String) mdGlobals.FieldMap.Item(strFieldID)))
        End Sub

        Public Overloads Sub Add(item As mdFieldmap.FieldMap.Entry)
            MyBase.Add(item)
            RaiseEvent SizeChanged()
        End Sub

        Public Overloads Sub AddRange(items As IEnumerable(Of mdFieldmap.FieldMap.Entry))
            MyBase.AddRange(items)
            RaiseEvent SizeChanged()
        End Sub

        ''' <summary>
        ''' Columns are matched by their real database name. Unlike the IDataReader overload,
        ''' nothing is skipped here, so the list stays index-aligned with DataRow.ItemArray, which
        ''' the clRowData(DataRow) constructor uses as RawData.
        ''' </summary>
        Public Overloads Sub AddRange(items As DataColumnCollection)
            For Each col As DataColumn In items
                MyBase.Add(mdGlobals.FieldMap.FieldbyRealName(col.ColumnName))
            Next
            RaiseEvent SizeChanged()
        End Sub

        ''' <summary>
        ''' Columns with no field-map entry are skipped and traced, so the list can end up shorter
        ''' than FieldCount. The clRowData(IDataReader) constructor handles that by falling back to
        ''' GetOrdinal.
        ''' </summary>
        Public Overloads Sub AddRange(oReader As IDataReader)
            Dim i As Integer
            For i = 0 To oReader.FieldCount - 1
                Dim strFieldName As String
                strFieldName = oReader.GetName(i)
                Dim oFieldEntry As mdFieldmap.FieldMap.Entry
                oFieldEntry = mdGlobals.FieldMap.FieldbyRealName(strFieldName)
                If oFieldEntry Is Nothing Then
                    mdTracer.TraceDebug("clFieldList.AddRange(IDataReader): überspringe unbekannte Spalte " & strFieldName)
                Else
                    MyBase.Add(oFieldEntry)
                End If
            Next
            RaiseEvent SizeChanged()
        End Sub

        ''' <summary>
        ''' Accepts plain entries, advanced fields (their underlying Field is taken) and subqueries
        ''' with exactly one field. Any other ISQL item throws from Add_int, possibly after part of
        ''' the range has been added.
        ''' </summary>
        Public Overloads Sub AddRange(items As clSQLQueryNew.clFieldList)
            For Each oItem In items
                Me.Add_int(oItem)
            Next
            RaiseEvent SizeChanged()
        End Sub

        ''' <summary>
        ''' Copies nCount entries starting at nStartIndex and raises SizeChanged once at the end.
        ''' For example, start 2 and count 3 copies elements 2, 3 and 4.
        ''' </summary>
        Friend Overloads Sub AddRange(arrInput As mdFieldmap.FieldMap.Entry(), nStartIndex As Integer, nCount As Integer)
            For i = nStartIndex To nStartIndex + nCount - 1
                MyBase.Add(arrInput(i))
            Next
            RaiseEvent SizeChanged()
        End Sub

        ''' <summary>
        ''' Recurses on a single-field subquery, so nested one-field queries unwrap down to their
        ''' entry. A query with zero or several fields throws.
        ''' </summary>
        Private Sub Add_int(oSql As ISQL)
            If TypeOf oSql Is mdFieldmap.FieldMap.Entry Then
                MyBase.Add(DirectCast(oSql, mdFieldmap.FieldMap.Entry))
            ElseIf TypeOf oSql Is clSQLQueryNew.clAdvancedField Then
                MyBase.Add(DirectCast(oSql, clSQLQueryNew.clAdvancedField).Field)
            ElseIf TypeOf oSql Is clSQLQueryNew Then
                Dim oQuery = DirectCast(oSql, clSQLQueryNew)
                If oQuery.Fields.Count = 1 Then
                    Add_int(oQuery.Fields(0))
                Else
                    Throw New MimevelException("clRowData.clFieldList.AddRange kann nur Felder aufnehmen!")
                End If
            Else
                Throw New MimevelException("clRowData.clFieldList.AddRange kann nur Felder aufnehmen!")
            End If
        End Sub

        ''' <summary>
        ''' The base removal happens first, so the handler already sees the shorter Fields list and
        ''' copies RawData(i+1) into RawData(i) from the removed index onward.
        ''' </summary>
        Public Overloads Sub RemoveAt(index As Integer)
            MyBase.RemoveAt(index)
            RaiseEvent ItemRemoved(index)
        End Sub

        ''' <summary>
        ''' Removes only the first occurrence, as found by IndexOf. If the entry is absent, nothing
        ''' changes and no event is raised.
        ''' </summary>
        Public Overloads Sub Remove(elem As mdFieldmap.FieldMap.Entry)
            Dim nIndex As Integer
            nIndex = IndexOf(elem)
            If nIndex > -1 Then
                RemoveAt(nIndex)
            End If
        End Sub

        ''' <summary>
        ''' Raises SizeChanged so the owning row shrinks RawData to zero length.
        ''' </summary>
        Public Overloads Sub Clear()
            MyBase.Clear()
            RaiseEvent SizeChanged()
        End Sub

        ''' <summary>
        ''' Returns True when every entry is one of arrFields, and an empty list returns True. The
        ''' early length check also rejects duplicates: the list {A, A} against the array {A} has
        ''' Count 2 &gt; 1 and returns False, although it holds only A.
        ''' </summary>
        Public Function ContainsOnly(ParamArray arrFields As mdFieldmap.FieldMap.Entry()) As Boolean
            If Me.Count > arrFields.Length Then
                Return False
            Else
                For Each oEntry In Me
                    If Array.IndexOf(arrFields, oEntry) < 0 Then
                        Return False
                    End If
                Next
                Return True
            End If
        End Function
    End Class

    ''' <summary>
    ''' Read-only stream that produces "&lt;rowset&gt;" XML on demand. Each Read pulls further rows
    ''' from the reader only until the buffer holds the requested byte count, so a large result set
    ''' is never built as one string.
    ''' </summary>
    Public Class clRowListDataReaderStream
        Inherits mdTools.clReadonlyStream

        ''' <summary>
        ''' Holds generated XML bytes that callers have not read yet.
        ''' </summary>
        Public Buffer As New clMimeData.clAdvancedByteArray
        Public Reader As DbDataReader
        Public Table As mdFieldmap.TableMap.Entry

        ''' <summary>
        ''' Built once from the reader's columns and assigned to every row this stream creates, so
        ''' all of those rows share this one list instance.
        ''' </summary>
        Private arrFields As New clFieldList
        Private nKeyIndex As Integer
        Private nOwnerIndex As Integer

        ''' <summary>
        ''' Resolves every reader column, then finds the key and owner columns. Both must be
        ''' present, because each row's identifier is built from them. The opening tag is buffered
        ''' before the first Read.
        ''' </summary>
        Public Sub New(oTable As mdFieldmap.TableMap.Entry, oReader As DbDataReader)
            Reader = oReader
            Table = oTable

            For i = 0 To oReader.FieldCount - 1
                arrFields.Add(mdGlobals.FieldMap.FieldbyRealName(oReader.GetName(i)))
            Next
            nKeyIndex = arrFields.IndexOf(oTable.KeyField)
            nOwnerIndex = arrFields.IndexOf(oTable.OwnerField)

            If nKeyIndex = -1 OrElse nOwnerIndex = -1 Then
                Throw New MimevelException("Erstellung der XML Daten ist fehlgeschlagen. Die Fieldmap für " & oTable.KeyField.RealFieldName & " ist nicht eindeutig.")
            End If
            Buffer.Append("<rowset>")
        End Sub

        ''' <summary>
        ''' Returns False only after the reader has been closed. The call that finds no more rows
        ''' appends the closing tag, closes the reader and still returns True, so Read can drain
        ''' that tail.
        ''' </summary>
        Private Function TryAppend() As Boolean
            If Reader.IsClosed Then
                Return False
            End If

            If Reader.Read() Then
                Dim arrData(Reader.FieldCount - 1) As Object
                Reader.GetValues(arrData)

                ' Key and owner come from ToString of the raw values, so a DBNull key becomes an
                ' empty string. Decoded keeps its default of True in this path, so ToXML writes
                ' the values as read, without DecodeRow.
                Dim oRow As New clRowData(New clRowIdentifier(arrData(nKeyIndex).ToString(), arrData(nOwnerIndex).ToString(), Table), arrData)
                ' Replaces the Fields list set up by the constructor with the shared list.
                ' WithEvents rewires the handlers to it, and the list length matches arrData.
                oRow.Fields = arrFields
                ' Setting enReady runs SetQueryInfo, which may clone the row as its OriginalRow
                ' snapshot before it is serialized.
                oRow.Status = clRowData.enRowStatus.enReady

                Buffer.Append(ControlChars.CrLf)
                ' Only bCreateValidXml is True here. The row therefore carries version="2" and
                ' writes XmlValue formatting (invariant numbers, sortable dates) that _FromXML
                ' reads back in valid mode.
                Buffer.Append(oRow.ToXML(False, False, False, False, False, False, Nothing, True, False))
            Else
                Buffer.Append(ControlChars.CrLf)
                Buffer.Append("</rowset>")

                Reader.Close()
            End If

            Return True
        End Function

        ''' <summary>
        ''' Fills the buffer until it holds count bytes or the reader is finished, then copies
        ''' whatever Buffer.Read returns. The return value is that array's length, so near the end
        ''' it can be smaller than count.
        ''' </summary>
        Public Overrides Function Read(target() As Byte, offset As Integer, count As Integer) As Integer
            Do While Buffer.BytesAvailable < count
                If Not TryAppend() Then
                    Exit Do
                End If
            Loop

            Dim arrData = Buffer.Read(count)
            Array.Copy(arrData, 0, target, offset, arrData.Length)
            Return arrData.Length
        End Function
    End Class

    ''' <summary>
    ''' Pairs a value with its field-map entry. Value runs FromDataToField to convert to the field's
    ''' type, and RawValue stores without conversion. Because this is a Structure, a copy returned
    ''' by FieldData is detached from the row, and changes reach the row only through SetFieldData.
    ''' </summary>
    <DebuggerDisplay("clFieldData {Field.FieldID} ({Field.RealFieldName}) = {mValue}")>
    Public Structure clFieldData
        Private mValue As Object
        Public Field As mdFieldmap.FieldMap.Entry

        ''' <summary>
        ''' Field must be assigned before Value, because FromDataToField returns Nothing while Field
        ''' is Nothing.
        ''' </summary>
        Public Sub New(oField As mdFieldmap.FieldMap.Entry, Value As Object)
            Field = oField
            Me.Value = Value
        End Sub

        ''' <summary>
        ''' Looks the field up by ID in the global field map. The value then goes through the same
        ''' conversion as the other constructor.
        ''' </summary>
        Public Sub New(strField As String, Optional Value As Object = Nothing)
            Field = mdGlobals.FieldMap.Item(strField)
            Me.Value = Value
        End Sub

        ''' <summary>
        ''' Returns Nothing for a default-constructed structure whose Field is not set.
        ''' </summary>
        Public ReadOnly Property FieldID As String
            Get
                If Field Is Nothing Then
                    Return Nothing
                Else
                    Return Field.FieldID
                End If
            End Get
        End Property

        ''' <summary>
        ''' Builds an SQL literal by field type. Most literals end with a space, but the boolean
        ''' ones ("1"/"0") do not. strPrefix and strPostfix are placed inside the quotes of string
        ''' literals: with prefix "%" the result has the form N'%&lt;encoded text&gt;' followed by a
        ''' space. Unknown field types return Nothing.
        ''' </summary>
        Public Function GetSQL(Optional strPrefix As String = "", Optional strPostfix As String = "") As String
            Select Case Field.FieldType
                Case mdFieldmap.enFieldType.enString, mdFieldmap.enFieldType.enMemo
                    ' N marks a Unicode literal. Fields listed in gmarrEncodeExFields use the
                    ' extended SQL encoder.
                    Return "N'" & strPrefix & If(Me.FieldID.IsAnyOf(gmarrEncodeExFields), mdDeEncode.EncodeForSQLEx(Text), mdDeEncode.EncodeForSQL(Text)) & strPostfix & "' "
                Case mdFieldmap.enFieldType.enInt, mdFieldmap.enFieldType.enAutoCounterInt, mdFieldmap.enFieldType.enFloat
                    If mValue Is Nothing Then
                        Return " NULL "
                    Else
                        Return String.Format(CultureInfo.InvariantCulture, "{0}", mValue) & " "
                    End If
                Case mdFieldmap.enFieldType.enBool
                    If mdTypes.MakeBool(mValue) Then
                        Return "1"
                    Else
                        Return "0"
                    End If
                Case mdFieldmap.enFieldType.enDate, mdFieldmap.enFieldType.enTimeStamp
                    ' Dates outside the years 1800 to 2999 are written as NULL. A year of 1799
                    ' logs a warning first. Date.MinValue, or an empty value, becomes NULL
                    ' silently because of the guard on the warning.
                    Dim dtValue As Date = mdTypes.MakeDate(mValue, Nothing)
                    If mdTools.Between(dtValue.Year, 1800, 2999) Then
                        Return mdGlobals.DBLayer.SQLTIMESTAMP(mdTypes.MakeDate(mValue, Nothing))
                    Else
                        If dtValue > Date.MinValue AndAlso mdTools.IsNotEmpty(mdTypes.MakeText(mValue)) Then
                            mdTracer.TraceWarn(String.Format("MakeDate(mValue).Year must be between 1800 and 2999 but was {0}. mValue = {1}. Assuming NULL", dtValue.Year, mValue))
                        End If
                        Return " NULL "
                    End If
                Case mdFieldmap.enFieldType.enAutoCounterXP
                    ' Counter keys of this type are quoted as plain (non-N) string literals via
                    ' QuoteSqlValue.
                    Return "'" & strPrefix & mdDeEncode.QuoteSqlValue(Text) & strPostfix & "' "
                Case mdFieldmap.enFieldType.enBLOB
                    If mValue Is Nothing Then
                        Return " NULL "
                    Else
                        ' Writes the hexadecimal text of the bytes as a 0x binary literal.
                        Return "0x" & Text & " "
                    End If
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Getter: dates use the current culture's short date, timestamps add the long time, and
        ''' Nothing, "" or Date.MinValue give "". BLOBs come out as hex via clBLOB, and a BLOB value
        ''' that is neither clBLOB nor Byte() falls through to Return Nothing. The setter goes
        ''' through Value, so formatting and type conversion apply.
        ''' </summary>
        Public Property Text As String
            Get
                Select Case Field.FieldType
                    Case mdFieldmap.enFieldType.enDate
                        If (TypeOf mValue Is String AndAlso String.IsNullOrEmpty(CStr(mValue))) OrElse (TypeOf mValue Is Date AndAlso CDate(mValue) = Date.MinValue) OrElse mValue Is Nothing Then
                            Return ""
                        End If
                        Return CDate(mValue).ToShortDateString()
                    Case mdFieldmap.enFieldType.enTimeStamp
                        If (TypeOf mValue Is String AndAlso String.IsNullOrEmpty(CStr(mValue))) OrElse (TypeOf mValue Is Date AndAlso CDate(mValue) = Date.MinValue) OrElse mValue Is Nothing Then
                            Return ""
                        End If
                        Return CDate(mValue).ToShortDateString() & " " & CDate(mValue).ToLongTimeString()
                    Case mdFieldmap.enFieldType.enBLOB
                        If TypeOf mValue Is clBLOB Then
                            Return DirectCast(mValue, clBLOB).HexString
                        End If
                        If TypeOf mValue Is Byte() Then
                            Dim oBlob As New clBLOB() With {.BinaryData = DirectCast(mValue, Byte())}
                            Return oBlob.HexString
                        End If
                    Case Else
                        If mValue Is Nothing Then
                            Return ""
                        End If
                        Return mValue.ToString()
                End Select
                Return Nothing
            End Get
            Set(value As String)
                Me.Value = value
            End Set
        End Property

        ''' <summary>
        ''' Values from the database normally pass through Decode. For the three listed field IDs
        ''' they are stored undecoded, and either way ValueFromDB then converts them without the
        ''' field formatter.
        ''' </summary>
        Public WriteOnly Property DBData As Object
            Set(value As Object)
                If Me.FieldID.IsAnyOf(New String() {"94003", "9C003", "9C004"}) Then
                    ValueFromDB = value
                    Return
                End If
                ValueFromDB = Decode(value)
            End Set
        End Property

        ''' <summary>
        ''' Maps DBNull to Nothing and decodes strings. All other values pass through unchanged.
        ''' DecodeRow also uses this to decode whole rows.
        ''' </summary>
        Public Shared Function Decode(oValue As Object) As Object
            If IsDBNull(oValue) Then
                Return Nothing
            ElseIf TypeOf oValue Is String Then
                Return mdDeEncode.Decode(CStr(oValue))
            Else
                Return oValue
            End If
        End Function

        ''' <summary>
        ''' Display string. String fields with a translatable lookup return the translated text when
        ''' the value is a String; a non-string value falls through to the field format. Lookup
        ''' fields that are not translatable return plain text. Memo fields are never formatted.
        ''' </summary>
        Public ReadOnly Property FormattedText As String
            Get
                If Value Is Nothing Then
                    Return ""
                End If
                Select Case Field.FieldType
                    Case mdFieldmap.enFieldType.enString
                        If Field.Lookup IsNot Nothing Then
                            If Field.HasLookup AndAlso Not mdLocalizer.IsNotLookupTranslateableField(Field.FieldID) Then
                                If Value.GetType() Is GetType(String) Then
                                    Return mdGlobals._T(CStr(Value), Nothing)
                                End If
                            Else
                                Return mdTypes.MakeText(Value)
                            End If
                        End If
                        If mdTools.IsNotEmpty(Field.FieldFormat) Then
                            Return mdToolsPrivate.Format(Value, Field.FieldFormat, Nothing)
                        Else
                            Return mdTypes.MakeText(Value)
                        End If
                    Case mdFieldmap.enFieldType.enMemo
                        Return mdTypes.MakeText(Value)
                    Case Else
                        Return mdToolsPrivate.Format(Value, Field.FieldFormat, Nothing)
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Nothing, a clBLOB reporting Empty, a zero-length array or an empty text all count as
        ''' empty. A value of " " does not, because the text is not trimmed.
        ''' </summary>
        Public ReadOnly Property Empty As Boolean
            Get
                If mValue Is Nothing Then
                    Return True
                ElseIf TypeOf mValue Is clBLOB Then
                    Return DirectCast(mValue, clBLOB).Empty
                ElseIf TypeOf mValue Is Array Then
                    Return DirectCast(mValue, Array).Length = 0
                Else
                    Return mdTypes.MakeText(mValue) = ""
                End If
            End Get
        End Property

        ''' <summary>
        ''' Converts the value through mdTypes by field type: text for string, date, counter, memo
        ''' and timestamp fields, Double for numeric fields, Boolean for bool fields. BLOBs are
        ''' returned as stored, and unknown types give Nothing.
        ''' </summary>
        Public ReadOnly Property ValueNotNull As Object
            Get
                Select Case Field.FieldType
                    Case mdFieldmap.enFieldType.enString, mdFieldmap.enFieldType.enDate, mdFieldmap.enFieldType.enAutoCounterXP, mdFieldmap.enFieldType.enMemo, mdFieldmap.enFieldType.enTimeStamp
                        Return mdTypes.MakeText(Value)
                    Case mdFieldmap.enFieldType.enInt, mdFieldmap.enFieldType.enAutoCounterInt, mdFieldmap.enFieldType.enFloat
                        Return mdTypes.MakeDouble(Value, Nothing)
                    Case mdFieldmap.enFieldType.enBool
                        Return mdTypes.MakeBool(Value)
                    Case mdFieldmap.enFieldType.enBLOB
                        Return Value
                    Case Else
                        Return Nothing
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Bypasses FromDataToField entirely. SetFieldDataFromUser uses it to store values as
        ''' given, and ToXML reads it to check for Date values.
        ''' </summary>
        Friend Property RawValue As Object
            Get
                Return mValue
            End Get
            Set(value As Object)
                mValue = value
            End Set
        End Property

        ''' <summary>
        ''' Runs FromDataToField with the formatter enabled, so a string is first parsed through the
        ''' field's format before type conversion.
        ''' </summary>
        Public Property Value As Object
            Get
                Return mValue
            End Get
            Set(value As Object)
                mValue = FromDataToField(value, True)
            End Set
        End Property

        ''' <summary>
        ''' Same conversion as Value but without the formatter, since database values are already in
        ''' storage form.
        ''' </summary>
        Public WriteOnly Property ValueFromDB As Object
            Set(value As Object)
                mValue = FromDataToField(value, False)
            End Set
        End Property

        ''' <summary>
        ''' The typed setters store through Value, so the value is converted to the field's type and
        ''' not to the type of the setter: ValueInteger = 5 on a Float field stores 5.0 as a Double.
        ''' </summary>
        Public Property ValueDouble As Double
            Get
                Return mdTypes.MakeDouble(Value, Nothing)
            End Get
            Set(value As Double)
                Me.Value = value
            End Set
        End Property

        Public Property ValueDecimal As Decimal
            Get
                Return mdTypes.MakeDecimal(Value, Nothing)
            End Get
            Set(value As Decimal)
                Me.Value = value
            End Set
        End Property

        Public Property ValueDate As Date
            Get
                Return mdTypes.MakeDate(Value, Nothing)
            End Get
            Set(value As Date)
                Me.Value = value
            End Set
        End Property

        Public Property ValueInteger As Integer
            Get
                Return mdTypes.MakeInt(Value)
            End Get
            Set(value As Integer)
                Me.Value = value
            End Set
        End Property

        Public Property ValueLong As Long
            Get
                Return mdTypes.MakeLong(Value)
            End Get
            Set(value As Long)
                Me.Value = value
            End Set
        End Property

        Public Property ValueBoolean As Boolean
            Get
                Return mdTypes.MakeBool(Value)
            End Get
            Set(value As Boolean)
                Me.Value = value
            End Set
        End Property

        Public ReadOnly Property ValueString As String
            Get
                If Value Is Nothing Then
                    Return String.Empty
                Else
                    Return mdTypes.MakeText(Value)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The nullable getters return Nothing only when the stored value is Nothing. Otherwise
        ''' they convert like the plain getters.
        ''' </summary>
        Public ReadOnly Property ValueDoubleNullable As Double?
            Get
                If Value Is Nothing Then
                    Return Nothing
                Else
                    Return mdTypes.MakeDouble(Value, Nothing)
                End If
            End Get
        End Property

        Public ReadOnly Property ValueDecimalNullable As Decimal?
            Get
                If Value Is Nothing Then
                    Return Nothing
                Else
                    Return mdTypes.MakeDecimal(Value, Nothing)
                End If
            End Get
        End Property

        Public ReadOnly Property ValueDateNullable As Date?
            Get
                If Value Is Nothing Then
                    Return Nothing
                Else
                    Return mdTypes.MakeDate(Value, Nothing)
                End If
            End Get
        End Property

        Public ReadOnly Property ValueIntegerNullable As Integer?
            Get
                If Value Is Nothing Then
                    Return Nothing
                Else
                    Return mdTypes.MakeInt(Value)
                End If
            End Get
        End Property

        Public ReadOnly Property ValueBooleanNullable As Boolean?
            Get
                If Value Is Nothing Then
                    Return Nothing
                Else
                    Return mdTypes.MakeBool(Value)
                End If
            End Get
        End Property

        Public ReadOnly Property ValueStringNullable As String
            Get
                If Value Is Nothing Then
                    Return Nothing
                Else
                    Return mdTypes.MakeText(Value)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Getter produces culture-independent text: integers and decimals in invariant culture,
        ''' dates as the sortable "s" pattern (yyyy-MM-ddTHH:mm:ss, with the time cut to midnight
        ''' for date fields), booleans as "True"/"False".
        ''' </summary>
        Public Property XmlValue As String
            Get
                If Value Is Nothing Then
                    Return Nothing
                End If
                Select Case Field.FieldType
                    Case mdFieldmap.enFieldType.enString, mdFieldmap.enFieldType.enAutoCounterXP, mdFieldmap.enFieldType.enMemo
                        Return Text
                    Case mdFieldmap.enFieldType.enInt, mdFieldmap.enFieldType.enAutoCounterInt
                        Return ValueInteger.ToString(CultureInfo.InvariantCulture)
                    Case mdFieldmap.enFieldType.enFloat
                        Return ValueDecimal.ToString(CultureInfo.InvariantCulture)
                    Case mdFieldmap.enFieldType.enDate
                        Return ValueDate.Date.ToString("s")
                    Case mdFieldmap.enFieldType.enTimeStamp
                        Return ValueDate.ToString("s")
                    Case mdFieldmap.enFieldType.enBLOB
                        Return Text
                    Case mdFieldmap.enFieldType.enBool
                        Return If(ValueBoolean, "True", "False")
                    Case Else
                        Return Text
                End Select
            End Get
            Set(value As String)
                ' An empty input leaves the current value unchanged and does not clear it.
                If Not mdTools.IsEmpty(value) Then
                    Select Case Field.FieldType
                        Case mdFieldmap.enFieldType.enString, mdFieldmap.enFieldType.enAutoCounterXP, mdFieldmap.enFieldType.enMemo
                            Text = value
                        Case mdFieldmap.enFieldType.enInt, mdFieldmap.enFieldType.enAutoCounterInt
                            ValueInteger = mdTypes.MakeInt(value)
                        Case mdFieldmap.enFieldType.enFloat
                            ' Parsed with the invariant culture, so "1.5" means one and a half
                            ' whatever the user's locale is.
                            ValueDecimal = mdTypes.MakeDecimal(value, CultureInfo.InvariantCulture)
                        Case mdFieldmap.enFieldType.enDate
                            ' ValueDate is passed ByRef, so VB writes the parse result back
                            ' through the property setter after the call. If the date-only pattern
                            ' fails, the next line overwrites it with the "s" parse, which throws
                            ' FormatException if that also fails.
                            If Not Date.TryParseExact(value, "yyyy-MM-dd", CultureInfo.InvariantCulture.DateTimeFormat, DateTimeStyles.None, ValueDate) Then
                                ValueDate = Date.ParseExact(value, "s", CultureInfo.InvariantCulture.DateTimeFormat)
                            End If
                        Case mdFieldmap.enFieldType.enTimeStamp
                            ' Timestamps accept only the "s" pattern. Any other input throws
                            ' FormatException.
                            ValueDate = Date.ParseExact(value, "s", CultureInfo.InvariantCulture.DateTimeFormat)
                        Case mdFieldmap.enFieldType.enBLOB
                            Text = value
                        Case mdFieldmap.enFieldType.enBool
                            ValueBoolean = mdTypes.MakeBool(value)
                        Case Else
                            Text = value
                    End Select
                End If
            End Set
        End Property

        ''' <summary>
        ''' A clFieldData argument is unwrapped to its string. Nothing and "" become Nothing for
        ''' every field type, so an empty string is never stored. If the formatter step fails, the
        ''' error is logged and shown, and conversion continues with the unformatted string.
        ''' </summary>
        Private Function FromDataToField(oValue As Object, bUseFormatter As Boolean) As Object
            If Field Is Nothing Then
                Return Nothing
            End If
            If TypeOf oValue Is clFieldData Then
                oValue = DirectCast(oValue, clFieldData).ValueString
            End If
            If oValue Is Nothing OrElse (TypeOf oValue Is String AndAlso CStr(oValue) = "") Then
                Return Nothing
            End If
            ' The formatter only applies to string input on fields with a FieldFormat. Typed
            ' values such as Double or Date skip it.
            If bUseFormatter AndAlso TypeOf oValue Is String AndAlso mdTools.IsNotEmpty(Field.FieldFormat) Then
                Try
                    oValue = Field.Format().ToData(CStr(oValue))
                Catch ex As Exception
                    mdLogger.LogError("clFieldData", "Error in clFieldData: Field.Format.ToData failed for Field " & Field.FieldID & " and Value " & mdTypes.MakeText(oValue) & ". Continuing unformatted", ex.ToString())
                    mdTools.ShowMessage(mdGlobals._T("Ein Datenfeld konnte nicht korrekt formatiert werden. Details finden Sie im System-Log", Nothing))
                End Try
            End If
            Select Case Field.FieldType
                Case mdFieldmap.enFieldType.enString, mdFieldmap.enFieldType.enAutoCounterXP, mdFieldmap.enFieldType.enMemo
                    Return mdTypes.MakeText(oValue)
                Case mdFieldmap.enFieldType.enInt, mdFieldmap.enFieldType.enAutoCounterInt
                    If IsDBNull(oValue) OrElse IsNothing(oValue) Then
                        Return Nothing
                    End If
                    Return mdTypes.MakeInt(oValue)
                Case mdFieldmap.enFieldType.enFloat
                    If IsDBNull(oValue) OrElse IsNothing(oValue) Then
                        Return Nothing
                    End If
                    Return mdTypes.MakeDouble(oValue, Nothing)
                Case mdFieldmap.enFieldType.enBool
                    ' Bool fields never store Nothing from here unless the input was Nothing or
                    ' "", which returned earlier.
                    Return mdTypes.MakeBool(oValue)
                Case mdFieldmap.enFieldType.enDate, mdFieldmap.enFieldType.enTimeStamp
                    If IsDBNull(oValue) OrElse IsNothing(oValue) Then
                        Return Nothing
                    End If
                    Return mdTypes.MakeDate(oValue, Nothing)
                Case mdFieldmap.enFieldType.enBLOB
                    ' A BLOB given as a string is first read as hex, and on FormatException as
                    ' Base64. Values of other types, DBNull included, become Nothing.
                    If TypeOf oValue Is clBLOB Then
                        Return DirectCast(oValue, clBLOB).BinaryData
                    ElseIf TypeOf oValue Is String Then
                        Try
                            Dim oBlob As New clBLOB
                            oBlob.HexString = CStr(oValue)
                            Return oBlob.BinaryData
                        Catch ex As FormatException
                            Return Convert.FromBase64String(CStr(oValue))
                        End Try
                    ElseIf TypeOf oValue Is Byte() Then
                        Return oValue
                    ElseIf IsDBNull(oValue) Then
                        Return Nothing
                    Else
                        Return Nothing
                    End If
            End Select
            Return Nothing
        End Function
    End Structure

    ''' <summary>
    ''' Starts with Status enEmpty and no table, so FieldData throws until a status is set.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Sets only the table. Fields and RawData stay empty.
    ''' </summary>
    Public Sub New(oTable As mdFieldmap.TableMap.Entry)
        MyBase.Table = oTable
    End Sub

    ''' <summary>
    ''' The Identifier setter writes Key and Owner through the overridden setters, which call
    ''' SetFieldData, so the key and owner fields are added to Fields with their values.
    ''' </summary>
    Public Sub New(oIdentifier As clRowIdentifier)
        MyBase.New(oIdentifier)
        Me.Identifier = oIdentifier
    End Sub

    ''' <summary>
    ''' Fields are copied first, and SizeChanged sizes RawData, which is then replaced by a shallow
    ''' copy of the source array. Sub-rows are added as the same objects, unlike CopyTo, which
    ''' clones them. The snapshot that setting Status may take here is replaced by the source's
    ''' OriginalRow when the source has one.
    ''' </summary>
    Public Sub New(oRow As clRowData)
        MyBase.New()
        Fields.AddRange(oRow.Fields)
        RawData = DirectCast(oRow.RawData.Clone(), Object())
        Me.Identifier = oRow.Identifier
        Me.Status = oRow.Status
        If oRow.moSubRows Is Nothing Then
            Me.moSubRows = Nothing
        Else
            Me.SubRows.AddRange(oRow.moSubRows)
        End If
        Me.mReplicationDate = oRow.mReplicationDate
        Me.mChanged = oRow.mChanged
        If oRow.QueryTime <> Nothing Then
            Me.mdQueryTime = oRow.QueryTime
        End If
        If oRow.OriginalRow IsNot Nothing Then
            Me.OriginalRow = oRow.OriginalRow
        End If
    End Sub

    ''' <summary>
    ''' RawData is replaced after the base constructor has added key and owner fields, so Fields no
    ''' longer matches the array. The two callers in this document assign a matching Fields list
    ''' right afterwards.
    ''' </summary>
    Public Sub New(oIdentifier As clRowIdentifier, ParamArray oData() As Object)
        Me.New(oIdentifier)
        Me.RawData = oData
    End Sub

    ''' <summary>
    ''' The fields are added before the identity is written, so RawData is already sized and the key
    ''' and owner values land at their existing positions.
    ''' </summary>
    Public Sub New(oIdentifier As clRowIdentifier, oFields As IEnumerable(Of mdFieldmap.FieldMap.Entry))
        MyBase.New(oIdentifier)
        Fields.AddRange(oFields)
        Me.Identifier = oIdentifier
    End Sub

    Public Sub New(strTableID As String, oRow As DataRow)
        Me.New(mdGlobals.TableMap.Item(strTableID), oRow)
    End Sub

    ''' <summary>
    ''' Copies only columns whose field ID starts with the table ID: for TableID "29", field "29650"
    ''' is copied and "90801" is skipped. Values go through SetFieldData(ID, value, True), so they
    ''' are decoded and missing IDs are ignored silently. Becoming enReady then takes the snapshot.
    ''' </summary>
    Public Sub New(oTable As mdFieldmap.TableMap.Entry, oRow As DataRow)
        MyBase.Table = oTable

        Dim oCol As DataColumn
        For Each oCol In oRow.Table.Columns
            Dim strFeldID As String
            strFeldID = mdGlobals.FieldMap.FieldIDbyRealName(oCol.ColumnName)
            If Not String.IsNullOrEmpty(strFeldID) AndAlso strFeldID.StartsWith(oTable.TableID) Then
                If mdGlobals.FieldMap.ContainsKey(strFeldID) Then
                    Me.SetFieldData(strFeldID, oRow(oCol), True)
                End If
            End If
        Next

        Me.Status = enRowStatus.enReady

        Me.SetQueryInfo()
    End Sub

    ''' <summary>
    ''' Needs at least one column, because the table is taken from the first field. RawData is the
    ''' undecoded ItemArray, so the first FieldData call below decodes the whole row. The
    ''' special-field values are copied into the identity base without writing them back into
    ''' RawData.
    ''' </summary>
    Public Sub New(oRow As DataRow)
        MyBase.New()
        Fields.AddRange(oRow.Table.Columns)
        Table = Fields(0).Table
        Me.RawData = oRow.ItemArray
        Me.Decoded = False
        ' At this point Key and Owner are not set yet, so the snapshot check in SetQueryInfo may
        ' not pass. The final SetQueryInfo call retries once the identity is complete.
        Me.Status = enRowStatus.enReady

        If Fields.Contains(Table.KeyField) Then
            MyBase.Key = FieldData(Table.KeyField).ValueString
        End If

        If Table.ContainsKey2Column AndAlso Fields.Contains(Table.Key2Field) Then
            MyBase.Key2 = FieldData(Table.Key2Field).ValueString
        End If

        If Fields.Contains(Table.ChangedField) Then
            Me.mChanged = FieldData(Table.ChangedField).ValueBoolean
        End If

        If Fields.Contains(Table.ReplicationDateField) Then
            Me.mReplicationDate = FieldData(Table.ReplicationDateField).ValueDate
        End If

        If Fields.Contains(Table.OwnerField) Then
            MyBase.Owner = FieldData(Table.OwnerField).ValueString
        End If

        SetQueryInfo()
    End Sub

    ''' <summary>
    ''' SizeChanged has already made RawData as long as Fields. When every reader column was mapped,
    ''' GetValues copies in one call. Otherwise each field is fetched by its real name through
    ''' GetOrdinal, because skipped columns shift the positions.
    ''' </summary>
    Public Sub New(oReader As IDataReader)
        Fields.AddRange(oReader)
        Table = Fields(0).Table
        If oReader.FieldCount = RawData.Length Then
            oReader.GetValues(RawData)
        Else
            For nIndex = 0 To Fields.Count - 1
                Dim nSqlIndex As Integer
                nSqlIndex = oReader.GetOrdinal(Me.Fields(nIndex).RealFieldName)
                RawData(nIndex) = oReader.GetValue(nSqlIndex)
            Next
        End If

        Decoded = False
        Status = enRowStatus.enReady

        If Fields.Contains(Table.KeyField) Then
            MyBase.Key = FieldData(Table.KeyField).ValueString
        End If

        If Table.ContainsKey2Column AndAlso Fields.Contains(Table.Key2Field) Then
            MyBase.Key2 = FieldData(Table.Key2Field).ValueString
        End If

        If Fields.Contains(Table.ChangedField) Then
            Me.mChanged = FieldData(Table.ChangedField).ValueBoolean
        End If

        If Fields.Contains(Table.ReplicationDateField) Then
            Me.mReplicationDate = FieldData(Table.ReplicationDateField).ValueDate
        End If

        If Fields.Contains(Table.OwnerField) Then
            MyBase.Owner = FieldData(Table.OwnerField).ValueString
        End If

        SetQueryInfo()
    End Sub

    ''' <summary>
    ''' The caller supplies the field list, and GetValues fills RawData position by position in
    ''' reader order, so the list must follow the reader's column order. Table can be Nothing here,
    ''' which is why the identity reads are guarded.
    ''' </summary>
    Public Sub New(arrFields As IEnumerable(Of mdFieldmap.FieldMap.Entry), oReader As IDataReader)
        Fields.AddRange(arrFields)
        Table = Fields(0).Table
        oReader.GetValues(RawData)

        Decoded = False
        Status = enRowStatus.enReady

        If Table IsNot Nothing Then
            If Fields.Contains(Table.KeyField) Then
                MyBase.Key = FieldData(Table.KeyField).ValueString
            End If

            If Table.ContainsKey2Column AndAlso Fields.Contains(Table.Key2Field) Then
                MyBase.Key2 = FieldData(Table.Key2Field).ValueString
            End If

            If Fields.Contains(Table.ChangedField) Then
                Me.mChanged = FieldData(Table.ChangedField).ValueBoolean
            End If

            If Fields.Contains(Table.ReplicationDateField) Then
                Me.mReplicationDate = FieldData(Table.ReplicationDateField).ValueDate
            End If

            If Fields.Contains(Table.OwnerField) Then
                MyBase.Owner = FieldData(Table.OwnerField).ValueString
            End If
        End If
        SetQueryInfo()
    End Sub

    ''' <summary>
    ''' The array is used as given, not copied, so it must be in the same order and of the same
    ''' length as arrFields.
    ''' </summary>
    Public Sub New(arrFields As IEnumerable(Of mdFieldmap.FieldMap.Entry), arrData As Object())
        Fields.AddRange(arrFields)
        Table = Fields(0).Table
        RawData = arrData
        Decoded = False
        Status = enRowStatus.enReady

        If Fields.Contains(Table.KeyField) Then
            MyBase.Key = FieldData(Table.KeyField).ValueString
        End If

        If Table.ContainsKey2Column AndAlso Fields.Contains(Table.Key2Field) Then
            MyBase.Key2 = FieldData(Table.Key2Field).ValueString
        End If

        If Fields.Contains(Table.ChangedField) Then
            Me.mChanged = FieldData(Table.ChangedField).ValueBoolean
        End If

        If Fields.Contains(Table.ReplicationDateField) Then
            Me.mReplicationDate = FieldData(Table.ReplicationDateField).ValueDate
        End If

        If Fields.Contains(Table.OwnerField) Then
            MyBase.Owner = FieldData(Table.OwnerField).ValueString
        End If
        SetQueryInfo()
    End Sub

    ''' <summary>
    ''' Builds a new row for TargetTable and copies each field whose replacement-map target exists
    ''' and starts with the target table ID. Values go through SetFieldData(ID, value, False), so
    ''' they are decoded again, and a target missing from the table's own field map is logged as a
    ''' warning.
    ''' </summary>
    Public Shared Function TranslateRow(oRow As clRowData, TargetTable As mdFieldmap.TableMap.Entry) As clRowData
        Dim TransFieldMap As Dictionary(Of String, String)
        TransFieldMap = mdGlobals.FieldMap.GetReplacementFields()

        Dim oOutputRow As New clRowData(TargetTable)

        oOutputRow.Status = clRowData.enRowStatus.enPreparedForAdding
        For Each oField In oRow.Fields
            Dim strTargetFieldID As String = ""
            TransFieldMap.TryGetValue(oField.FieldID, strTargetFieldID)
            If Not String.IsNullOrEmpty(strTargetFieldID) Then
                If mdGlobals.FieldMap.ContainsKey(strTargetFieldID) AndAlso strTargetFieldID.StartsWith(TargetTable.TableID) Then
                    oOutputRow.SetFieldData(strTargetFieldID, oRow.FieldData(oField).Value, False)
                End If
            End If
        Next
        Return oOutputRow
    End Function

    ''' <summary>
    ''' Takes the snapshot only once: when none exists, when this row is not itself a snapshot, and
    ''' when the identifier is valid. Me.Clone runs CopyTo, which may already assign a
    ''' CloneForQueryData snapshot to this row; the full clone assigned here then replaces it.
    ''' </summary>
    Private Sub SetQueryInfo()
        If OriginalRow Is Nothing AndAlso Not IsQueryDataRow AndAlso Identifier IsNot Nothing AndAlso mdTools.IsValidIdentifier(Identifier) Then
            OriginalRow = Me.Clone
            mdQueryTime = Date.Now
        End If
    End Sub

    ''' <summary>
    ''' Backing field of OriginalRow. The snapshot of the row as it was when it became ready or was
    ''' loaded.
    ''' </summary>
    Private mQueryDataRow As clRowData = Nothing
    ''' <summary>
    ''' Set through the OriginalRow setter on the snapshot itself, so a snapshot never takes a
    ''' snapshot of its own.
    ''' </summary>
    Friend IsQueryDataRow As Boolean = False
    ''' <summary>
    ''' Assigning a row here also marks it as a snapshot. CloneForQueryData assigns a snapshot to
    ''' itself just to set that flag.
    ''' </summary>
    Friend Property OriginalRow As clRowData
        Get
            Return mQueryDataRow
        End Get
        Set(value As clRowData)
            mQueryDataRow = value
            If mQueryDataRow IsNot Nothing Then
                mQueryDataRow.IsQueryDataRow = True
            End If
        End Set
    End Property


    Private mdQueryTime As Date
    ''' <summary>
    ''' Time the snapshot was taken. Default Date (MinValue) when there is none.
    ''' </summary>
    Friend ReadOnly Property QueryTime As Date
        Get
            Return mdQueryTime
        End Get
    End Property
    ''' <summary>
    ''' Asks the data engine for the next counter value of the key field. The Key setter stores it
    ''' as field data and updates the identity.
    ''' </summary>
    Public Sub SetAutoCounterKey(oTable As mdFieldmap.TableMap.Entry, Datablock As clDataBlock)
        Me.Key = Datablock.GetDataEngine.CounterValue(Datablock, oTable.KeyField)
    End Sub

    ''' <summary>
    ''' For each UI join from this table to the given row's table, writes the join key (Field1), the
    ''' owner (Owner1) and the optional table discriminator (Table2Field) whenever they differ from
    ''' the current values. Returns True if any field was written.
    ''' </summary>
    Public Function AddJoin(oIdentifier As clRowIdentifier) As Boolean
        Dim oJoin As mdFieldmap.JoinMapEntry
        Dim blnResult As Boolean
        blnResult = False
        For Each oJoin In Me.Table.JoinMap
            If oIdentifier.Table.TableID = oJoin.Table2 AndAlso oJoin.UseForUI Then
                Dim strField1Value As String
                If ContainsField(oJoin.Field1) Then
                    strField1Value = Me.FieldData(oJoin.Field1).ValueString
                Else
                    strField1Value = Nothing
                End If
                Dim strOwner1Value As String
                If ContainsField(oJoin.Owner1) Then
                    strOwner1Value = Me.FieldData(oJoin.Owner1).ValueString
                Else
                    strOwner1Value = Nothing
                End If
                If oIdentifier.Key <> strField1Value Then
                    Me.SetFieldData(New clFieldData(oJoin.Field1, oIdentifier.Key))
                    blnResult = True
                End If
                Dim strOwner As String
                strOwner = oIdentifier.Owner
                ' For system-owned target tables joined through their key field as owner, the
                ' target's key is used as the owner value instead of its owner.
                If oIdentifier.Table.OwnerType = mdFieldmap.enOwnerType.enOwnerSystem Then
                    If oJoin.Owner1 = oIdentifier.Table.KeyField.FieldID OrElse oJoin.Owner2 = oIdentifier.Table.KeyField.FieldID Then
                        strOwner = oIdentifier.Key
                    End If
                End If
                If strOwner <> strOwner1Value Then
                    Me.SetFieldData(New clFieldData(oJoin.Owner1, strOwner))
                    blnResult = True
                End If

                If mdTools.IsNotEmpty(oJoin.Table2Field) Then
                    Dim strTable2Value As String
                    If ContainsField(oJoin.Table2Field) Then
                        strTable2Value = Me.FieldData(oJoin.Table2Field).ValueString
                    Else
                        strTable2Value = Nothing
                    End If
                    If oIdentifier.TableID <> strTable2Value Then
                        Me.SetFieldData(New clFieldData(oJoin.Table2Field, oIdentifier.TableID))
                        blnResult = True
                    End If
                End If
            End If
        Next
        Return blnResult
    End Function

    'Das Fielddata-Objekt selbst ist nur für den Transport der Daten zwischen clRowData / clDataBlock.GetValue / SetValue gedacht
    Public Function FieldData(oField As mdFieldmap.FieldMap.Entry, Optional oDataBlock As clDataBlock = Nothing) As clFieldData
        ' Throws for an enEmpty row or a Nothing field. A field missing from a partial enReady row
        ' is logged with a stack trace and returned with a Nothing value, because Data(-1) returns
        ' Nothing. A calculated field missing from a full enReady row is fetched from the database
        ' and stored, which needs oDataBlock.
        If Status = enRowStatus.enEmpty Then
            Throw New MimevelException("Row is empty! Table:" & oField.Table.TableID)
        End If
        If (oField Is Nothing) Then
            Throw New MimevelException("oField is Nothing")
        End If

        If Status = enRowStatus.enReady AndAlso FillStyle = enRowFillStyle.enPartial AndAlso IndexOfField(oField) = -1 Then
            mdLogger.LogError("clRowData", oField.FieldID & " ist nicht in dieser nur partiell befüllten clRowData vorhanden", (New System.Diagnostics.StackTrace).ToString)
        ElseIf Status = enRowStatus.enReady AndAlso oField.IsCalculatedField AndAlso IndexOfField(oField) = -1 Then
            'db-requery necessary
            If oDataBlock Is Nothing Then
                Throw New MimevelException("Fehler in clRowData.FieldData: Zugriff auf berechnetes Feld " & oField.FieldID & " mit oDataBlock-Parameter=Nothing")
            End If
            ' Selects only this one field, filtered to this row's identifier. The result is stored
            ' through SetFieldDataFromDb, so the field is appended to Fields.
            Dim query As New clSQLQueryNew(enSqlFlags.None)
            query.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(Me.Identifier))
            query.Fields.Add(oField)
            SetFieldDataFromDb(oField, oDataBlock.DataEngine.GetValueFromQuery(query.GetSQL(), False, Nothing, True))
        End If
        ' Me(oField) reads through the default Data property, which decodes the row on first
        ' access and returns the first occurrence of the field.
        Return New clFieldData(oField, Me(oField))
    End Function
    ''' <summary>
    ''' The ID is resolved in the global field map, so fields of other tables can also be requested.
    ''' </summary>
    Public Function FieldData(strFieldID As String, Optional oDataBlock As clDataBlock = Nothing) As clFieldData
        'Das Fielddata-Objekt selbst ist nur für den Transport der Daten zwischen clRowData / clDataBlock.GetValue / SetValue gedacht
        Return FieldData(mdGlobals.FieldMap.Item(strFieldID), oDataBlock)
    End Function

    ''' <summary>
    ''' Returns only fields that are set, not calculated and belonging to this row's table. Both
    ''' WriteTo and the row's save path use this shape of data.
    ''' </summary>
    Public Function ToFieldDataArray() As List(Of clFieldData)
        Dim arrResult As New List(Of clFieldData)
        For Each oEntry In Me.Fields
            If oEntry IsNot Nothing AndAlso Not oEntry.IsCalculatedField AndAlso oEntry.TableID Is TableID Then
                arrResult.Add(Me.FieldData(oEntry))
            End If
        Next
        Return arrResult
    End Function

    ''' <summary>
    ''' Clearing Fields raises SizeChanged, which shrinks RawData to zero length. Identity values
    ''' cached in the base stay as they were.
    ''' </summary>
    Public Sub ClearData()
        Fields.Clear()
    End Sub

    'Leerzeichen am Ende und anfang entfernen
    Public Sub ClearWhitespaceAndNull()
        ' Key and Owner are trimmed through their setters, which write the trimmed values into
        ' RawData before the loop below.
        Me.Key = mdToolsPrivate.Trim(Me.Key)
        Me.Owner = mdToolsPrivate.Trim(Me.Owner)
        If Not Decoded Then
            DecodeRow()
        End If
        ' Every value is turned into text and trimmed, but only values that actually change are
        ' written back, so 5 stays an Integer while "  abc " becomes "abc". Any case of "NULL",
        ' such as "null", becomes Nothing.
        For i = RawData.GetLowerBound(0) To RawData.GetUpperBound(0)
            Dim newStr As String = mdTypes.MakeText(RawData(i))
            Dim newStrTrim = newStr.Trim()
            If (newStr <> newStrTrim) Then
                RawData(i) = newStrTrim
            End If
            If newStrTrim.EqualsCI("NULL") Then
                RawData(i) = Nothing
            End If
        Next
    End Sub

    ''' <summary>
    ''' Array.Resize keeps values by index and pads with Nothing, so alignment holds only when
    ''' fields are appended at the end or the list is cleared.
    ''' </summary>
    Private Sub Fields_SizeChanged() Handles Fields.SizeChanged
        Array.Resize(Me.RawData, Me.Fields.Count)
    End Sub

    ''' <summary>
    ''' Shifts the values after the removed position one step left, then trims the array. With
    ''' fields A, B, C and values 1, 2, 3, removing B (index 1) sets RawData(1)=3 and leaves 1, 3.
    ''' </summary>
    Private Sub Fields_ItemRemoved(nIndex As Integer) Handles Fields.ItemRemoved
        For i = nIndex To Fields.Count - 1
            RawData(i) = RawData(i + 1)
        Next
        Array.Resize(Me.RawData, Me.Fields.Count)
    End Sub

    ''' <summary>
    ''' Decodes every value once with clFieldData.Decode. The Decoded flag keeps later reads and
    ''' writes from decoding again.
    ''' </summary>
    Private Sub DecodeRow()
        RawData = Array.ConvertAll(RawData, New Converter(Of Object, Object)(AddressOf clRowData.clFieldData.Decode))
        Decoded = True
    End Sub

    ''' <summary>
    ''' The getter returns the first occurrence, or Nothing when the field is absent. The setter
    ''' writes every position holding the same field ID, so duplicates stay equal, and appends the
    ''' field first when it is missing. No type conversion happens here.
    ''' </summary>
    Default Public Property Data(oField As mdFieldmap.FieldMap.Entry) As Object
        Get
            Dim i As Integer
            i = IndexOfField(oField)
            Return Data(i)
        End Get
        Set(value As Object)
            Dim indixes() As Integer
            indixes = IndexesOfField(oField)
            If indixes(0) = -1 Then
                Fields.Add(oField)
                indixes = IndexesOfField(oField)
            End If
            For Each i In indixes
                Data(i) = value
            Next
        End Set
    End Property
    ''' <summary>
    ''' A negative index returns Nothing on read and throws on write. Both sides decode the row
    ''' before touching RawData, so raw and newly set values are never mixed. A write beyond the end
    ''' grows RawData even if Fields is shorter.
    ''' </summary>
    Default Public Property Data(i As Integer) As Object
        Get
            If i < 0 Then
                Return Nothing
            Else
                If Not Decoded Then
                    DecodeRow()
                End If
                Return RawData(i)
            End If

        End Get

        Set(value As Object)
            If i < 0 Then
                Throw New MimevelException("Index not found")
            End If
            If Not Decoded Then
                DecodeRow()
            End If
            If i <= RawData.GetUpperBound(0) Then
                RawData(i) = value
            Else
                Array.Resize(Me.RawData, i + 1)
                RawData(i) = value
            End If
        End Set
    End Property
    'Creates the display text uses by eAgentur's listview controls for each individual column
    Public ReadOnly Property Text(i As Integer) As String
        Get
            ' Returns "" both for an index past the end of RawData and for any conversion failure.
            ' The Col1Text to Col8Text properties rely on this.
            Try
                If i > RawData.GetUpperBound(0) Then
                    Return ""
                Else
                    Return mdTypes.MakeText(Data(i))
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Returns False for IDs that are not in the global field map, instead of failing in the
    ''' lookup.
    ''' </summary>
    Public Function ContainsField(strFieldId As String) As Boolean
        If Not mdGlobals.FieldMap.ContainsKey(strFieldId) Then
            Return False
        Else
            Return IndexOfField(mdGlobals.FieldMap.Item(strFieldId)) > -1
        End If
    End Function
    Public Function ContainsField(oField As mdFieldmap.FieldMap.Entry) As Boolean
        Return IndexOfField(oField) > -1
    End Function
    Public Function IndexOfField(strFieldId As String) As Integer
        Return IndexOfField(mdGlobals.FieldMap.Item(strFieldId))
    End Function
    ''' <summary>
    ''' Matches by the entry's equality through List.IndexOf. Any exception, such as Fields being
    ''' Nothing after Dispose, yields -1.
    ''' </summary>
    Public Function IndexOfField(oField As mdFieldmap.FieldMap.Entry) As Integer
        Try
            Return Fields.IndexOf(oField)
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' The result always has at least one element, and element 0 is -1 when the field is absent.
    ''' Later matches are found by FieldID: Fields A, B, A searched for A gives {0, 2}.
    ''' </summary>
    Private Function IndexesOfField(oField As mdFieldmap.FieldMap.Entry) As Integer()
        Dim nFirstIndex As Integer
        nFirstIndex = IndexOfField(oField)
        Dim result(0) As Integer
        result(0) = nFirstIndex
        If nFirstIndex > -1 Then
            Dim i As Integer
            For i = nFirstIndex + 1 To Fields.Count - 1
                If Fields(i) IsNot Nothing AndAlso Fields(i).FieldID = oField.FieldID Then
                    ReDim Preserve result(result.Length)
                    result(result.GetUpperBound(0)) = i
                End If
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' The getter returns the row itself, or, for alias tables, a new wrapper carrying the alias.
    ''' The setter copies table, key, key2 and owner; key and owner pass through the overriding
    ''' setters, so they are also written as field data.
    ''' </summary>
    Public Property Identifier As clRowIdentifier
        Get
            If TypeOf Table Is mdFieldmap.TableMap.EntryWithAlias Then
                Return New clRowIdentifierWithAlias(Me, clRowIdentifierWithAlias.GetAlias(Me))
            Else
                Return Me
            End If
        End Get
        Set(ByVal Value As clRowIdentifier)
            Table = Value.Table
            Key = Value.Key
            Key2 = Value.Key2
            Owner = Value.Owner
        End Set
    End Property

    Public Overrides Property Table As mdFieldmap.TableMap.Entry
        Get
            Return MyBase.Table
        End Get
        Set(value As mdFieldmap.TableMap.Entry)
            MyBase.Table = value
        End Set
    End Property

    ''' <summary>
    ''' True when every field is a special field, and also when the row has no fields at all.
    ''' </summary>
    Public ReadOnly Property Empty As Boolean
        Get
            For Each oField In Fields
                If Not oField.IsSpecialField Then Return False
            Next
            Return True
        End Get
    End Property


    ''' <summary>
    ''' The getter reads the cached base value. The setter writes the owner field, and
    ''' SetFieldData's special-field branch then updates the base value.
    ''' </summary>
    Public Overrides Property Owner As String
        Get
            Return MyBase.Owner
        End Get
        Set(ByVal Value As String)
            Me.SetFieldData(Table.OwnerField, Value)
        End Set
    End Property

    Public Overrides Property Key As String
        Get
            Return MyBase.Key
        End Get
        Set(ByVal Value As String)
            Me.SetFieldData(Table.KeyField, Value)
        End Set
    End Property

    Private mReplicationDate As Date
    ''' <summary>
    ''' The getter returns the cache that SetFieldData refreshes whenever the replication-date field
    ''' is written.
    ''' </summary>
    Public Property ReplicationDate As Date
        Get
            Return mReplicationDate
        End Get
        Set(value As Date)
            Me.SetFieldData(Table.ReplicationDateField, value)
        End Set
    End Property

    ''' <summary>
    ''' The optional system-column properties share one pattern: the getter returns a default when
    ''' the table lacks the column, while the setter writes the field regardless.
    ''' </summary>
    Public Property HideLog As Boolean
        Get
            If Table.ContainsHideLogColumn Then
                Return Me.FieldData(Table.HideLogField).ValueBoolean
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            Me.SetFieldData(Table.HideLogField, value)
        End Set
    End Property

    Private mChanged As Boolean
    ''' <summary>
    ''' Cached like ReplicationDate. The getter does not read RawData.
    ''' </summary>
    Public Property Changed As Boolean
        Get
            Return mChanged
        End Get
        Set(value As Boolean)
            Me.SetFieldData(Table.ChangedField, value)
        End Set
    End Property

    Public Property [ReadOnly] As Boolean
        Get
            If Table.ContainsReadOnlyColumn Then
                Return Me.FieldData(Table.ReadOnlyField).ValueBoolean
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            Me.SetFieldData(Table.ReadOnlyField, value)
        End Set
    End Property

    Public Property Created As Date?
        Get
            If Table.ContainsCreatedColumns Then
                Return Me.FieldData(Table.CreatedField).ValueDateNullable
            Else
                Return Nothing
            End If
        End Get
        Set(value As Date?)
            Me.SetFieldData(Table.CreatedField, value)
        End Set
    End Property

    Public Property CreatedBy As String
        Get
            If Table.ContainsCreatedColumns Then
                Return Me.FieldData(Table.CreatedUserField).ValueString
            Else
                Return Nothing
            End If
        End Get
        Set(value As String)
            Me.SetFieldData(Table.CreatedUserField, value)
        End Set
    End Property

    Public Property Modified As Date?
        Get
            If Table.ContainsModifiedColumns Then
                Return Me.FieldData(Table.ModifiedField).ValueDateNullable
            Else
                Return Nothing
            End If
        End Get
        Set(value As Date?)
            Me.SetFieldData(Table.ModifiedField, value)
        End Set
    End Property

    Public Property ModifiedBy As String
        Get
            If Table.ContainsModifiedColumns Then
                Return Me.FieldData(Table.ModifiedUserField).ValueString
            Else
                Return Nothing
            End If
        End Get
        Set(value As String)
            Me.SetFieldData(Table.ModifiedUserField, value)
        End Set
    End Property

    Public Property ACL As String
        Get
            If Table.ContainsACLColumn Then
                Return Me.FieldData(Table.ACLField).ValueString
            Else
                Return Nothing
            End If
        End Get
        Set(value As String)
            Me.SetFieldData(Table.ACLField, value)
        End Set
    End Property

    Public Property ConfigGroup As String
        Get
            If Table.ContainsConfigGroupColumn Then
                Return Me.FieldData(Table.ConfigGroupField).ValueString
            Else
                Return Nothing
            End If
        End Get
        Set(value As String)
            Me.SetFieldData(Table.ConfigGroupField, value)
        End Set
    End Property

    ''' <summary>
    ''' Indexes are zero-based positions in RawData, so Col1Text is the second value and Col8Text
    ''' the ninth. Missing positions give "".
    ''' </summary>
    Public ReadOnly Property Col1Text As String
        Get
            Return Me.Text(1)
        End Get
    End Property

    Public ReadOnly Property Col2Text As String
        Get
            Return Me.Text(2)
        End Get
    End Property

    Public ReadOnly Property Col3Text As String
        Get
            Return Me.Text(3)
        End Get
    End Property

    Public ReadOnly Property Col4Text As String
        Get
            Return Me.Text(4)
        End Get
    End Property

    Public ReadOnly Property Col5Text As String
        Get
            Return Me.Text(5)
        End Get
    End Property

    Public ReadOnly Property Col6Text As String
        Get
            Return Me.Text(6)
        End Get
    End Property

    Public ReadOnly Property Col7Text As String
        Get
            Return Me.Text(7)
        End Get
    End Property

    Public ReadOnly Property Col8Text As String
        Get
            Return Me.Text(8)
        End Get
    End Property

    ''' <summary>
    ''' For the listed table IDs (the empty ID included), the first column text is passed through _T
    ''' for translation. Either way an empty text becomes " ".
    ''' </summary>
    Public ReadOnly Property ComboText As String
        Get
            If (Me.TableID.Equals("5A") _
                OrElse Me.TableID.Equals("6B") _
                OrElse Me.TableID.Equals("6C") _
                OrElse Me.TableID.Equals("6E") _
                OrElse Me.TableID.Equals("6U") _
                OrElse Me.TableID.Equals("18") _
                OrElse Me.TableID.Equals("22") _
                OrElse Me.TableID.Equals("26") _
                OrElse Me.TableID.Equals("29") _
                OrElse Me.TableID.Equals("52") _
                OrElse Me.TableID.Equals("56") _
                OrElse Me.TableID.Equals("") _
                OrElse Me.TableID.Equals("57") _
                OrElse Me.TableID.Equals("58") _
                OrElse Me.TableID.Equals("61") _
                OrElse Me.TableID.Equals("66") _
                OrElse Me.TableID.Equals("67") _
                OrElse Me.TableID.Equals("69") _
                OrElse Me.TableID.Equals("73") _
                OrElse Me.TableID.Equals("74") _
                OrElse Me.TableID.Equals("75") _
                OrElse Me.TableID.Equals("76") _
                OrElse Me.TableID.Equals("79") _
                OrElse Me.TableID.Equals("7B") _
                OrElse Me.TableID.Equals("97") _
                OrElse Me.TableID.Equals("B9") _
                OrElse Me.TableID.Equals("P5") _
                OrElse Me.TableID.Equals("Q1")) Then 'ist format abteilung
                Return mdGlobals._T(mdTools.Coalesce(Text(1), " "), Nothing)
            Else
                Return mdTools.Coalesce(Text(1), " ")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Joins the values from position 1 onward with ", " and leaves position 0 out: values k, a, b,
    ''' c give "a, b, c".
    ''' </summary>
    Public ReadOnly Property ComboTextChained As String
        Get
            Dim result As String = Text(1)
            For i = 2 To Me.RawData.Length - 1
                result = result & ", " & Text(i)
            Next
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Connection group of the row: UpdateData_int saves the rows of one group in one batched SQL.
    ''' </summary>
    Public Property ConnID As Integer

    Private _Status As enRowStatus = enRowStatus.enEmpty
    ''' <summary>
    ''' Moving to enReady takes a snapshot through SetQueryInfo if none exists. Other states leave
    ''' an existing snapshot in place.
    ''' </summary>
    Public Property Status As enRowStatus
        Get
            Return _Status
        End Get
        Set(value As enRowStatus)
            _Status = value
            If _Status = enRowStatus.enReady Then
                SetQueryInfo()
            End If
        End Set
    End Property

    Private _FillStyle As enRowFillStyle = enRowFillStyle.enPartial
    Public Property FillStyle As enRowFillStyle
        Get
            Return _FillStyle
        End Get
        Set(value As enRowFillStyle)
            _FillStyle = value
        End Set
    End Property

    ''' <summary>
    ''' CopyTo and CloneForQueryData hand the same dictionary instance to copies, so changes are
    ''' visible in all of them.
    ''' </summary>
    Private _InitialFillFinished As Dictionary(Of String, Boolean) = New Dictionary(Of String, Boolean)
    Public Property InitialFillFinished As Dictionary(Of String, Boolean)
        Get
            Return _InitialFillFinished
        End Get
        Set(value As Dictionary(Of String, Boolean))
            _InitialFillFinished = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the key, changed, replication-date and owner fields with the cached values. Each
    ''' value passes through the Value setter, so it is converted to that field's type.
    ''' </summary>
    Public Function SpecialData() As clFieldData()
        Dim result() As clFieldData
        ReDim result(0 To 3)
        result(0).Field = Table.KeyField
        result(1).Field = Table.ChangedField
        result(2).Field = Table.ReplicationDateField
        result(3).Field = Table.OwnerField
        result(0).Value = Key
        result(1).Value = mChanged
        result(2).Value = mReplicationDate
        result(3).Value = Me.Owner
        Return result
    End Function

    ''' <summary>
    ''' Central write path. A row without a table takes it from the first two characters of the
    ''' field ID. Only IDs ending in "000" or "100", or with '9' as the third character, are
    ''' compared with the table's special fields, and a match updates the cached identity before the
    ''' value is written to every position of the field.
    ''' </summary>
    Public Sub SetFieldData(oFieldData As clFieldData)
        If oFieldData.Field Is Nothing Then
            Return
        End If

        If Table Is Nothing AndAlso mdGlobals.TableMap.ContainsKey(oFieldData.FieldID.Left(2)) Then
            Me.Table = mdGlobals.TableMap.Item(oFieldData.FieldID.Left(2))
        End If

        If Table IsNot Nothing Then
            If oFieldData.FieldID.EndsWith("000") OrElse oFieldData.FieldID.EndsWith("100") OrElse oFieldData.FieldID.Substring(2, 1) = "9" Then
                Select Case oFieldData.FieldID
                    Case Table.KeyField.FieldID
                        MyBase.Key = mdTypes.MakeText(oFieldData.Value)
                    Case Table.Key2Field.FieldID
                        MyBase.Key2 = mdTypes.MakeText(oFieldData.Value)
                    Case Table.ChangedField.FieldID
                        ' CBool and CDate turn Nothing into False and Date.MinValue, so clearing
                        ' these fields resets the caches to their defaults.
                        mChanged = CBool(oFieldData.Value)
                    Case Table.ReplicationDateField.FieldID
                        mReplicationDate = CDate(oFieldData.Value)
                    Case Table.OwnerField.FieldID
                        MyBase.Owner = CStr(oFieldData.Value)
                End Select
            End If
        End If
        Me(oFieldData.Field) = oFieldData.Value
    End Sub

    ''' <summary>
    ''' Applies each item in order through the single-item overload.
    ''' </summary>
    Public Overridable Sub SetFieldData(oFields As IEnumerable(Of clFieldData))
        For Each oField In oFields
            SetFieldData(oField)
        Next
    End Sub

    ''' <summary>
    ''' Looks the ID up in this table's field map, not the global one, so Table must be set. Unknown
    ''' IDs are skipped and logged unless bIgnoreMissingFields is True.
    ''' </summary>
    Public Sub SetFieldData(strFieldID As String, vValue As Object, Optional bIgnoreMissingFields As Boolean = False)
        If Not Me.Table.FieldMap.ContainsKey(strFieldID) Then
            If Not bIgnoreMissingFields Then
                mdLogger.LogWarning("clRowObjectsBase", "Field " & strFieldID & " no found in fieldmap and bIgnoreMissingFields=false", Nothing)
            End If
        Else
            SetFieldData(Me.Table.FieldMap.Item(strFieldID), vValue)
        End If
    End Sub

    ''' <summary>
    ''' Goes through DBData like SetFieldDataFromDb: strings are decoded and the field formatter is
    ''' not applied.
    ''' </summary>
    Public Sub SetFieldData(oField As mdFieldmap.FieldMap.Entry, vValue As Object)
        SetFieldData_Int(oField, vValue)
    End Sub

    Public Sub SetFieldDataFromDb(oField As mdFieldmap.FieldMap.Entry, vValue As Object)
        SetFieldData_Int(oField, vValue)
    End Sub

    ''' <summary>
    ''' Field is assigned before DBData because the conversion inside it returns Nothing when no
    ''' field is set.
    ''' </summary>
    Private Sub SetFieldData_Int(oField As mdFieldmap.FieldMap.Entry, vValue As Object)
        If oField IsNot Nothing Then
            Dim oFielddata As New clFieldData
            oFielddata.Field = oField
            oFielddata.DBData = vValue
            SetFieldData(oFielddata)
        End If
    End Sub

    ''' <summary>
    ''' Stores through RawValue, so the value is neither decoded, formatted nor converted.
    ''' </summary>
    Public Sub SetFieldDataFromUser(oField As mdFieldmap.FieldMap.Entry, vValue As Object)
        If oField IsNot Nothing Then
            SetFieldData(New clFieldData() With {.Field = oField, .RawValue = vValue})
        End If
    End Sub

    ''' <summary>
    ''' Returns a clone of this row carrying identity, status and snapshot, but only the fields
    ''' whose values differ, filled with oRowCompare's values. Fields only in oRowCompare are
    ''' ignored. Fields it lacks are included with this row's value only when bIncludeOrphanFields
    ''' is set. Me {A=1, B=2} against {A=1, B=3} gives {B=3}.
    ''' </summary>
    Public Function Diff(oRowCompare As clRowData, Optional bIncludeOrphanFields As Boolean = False, Optional bIgnoreCrLfDifferences As Boolean = False) As clRowData
        Dim oResult As clRowData
        oResult = Me.Clone

        ' RawData is emptied and Fields cleared, so the result starts without values while keeping
        ' the clone's identity and status.
        oResult.RawData = Array.Empty(Of Object)()
        oResult.Fields.Clear()

        Dim oField As mdFieldmap.FieldMap.Entry
        For Each oField In Me.Fields
            If oRowCompare.IndexOfField(oField) >= 0 Then
                If Not FieldDataEqual(oRowCompare.FieldData(oField), FieldData(oField), bIgnoreCrLfDifferences) Then
                    ' String values of these fields are run through EncodeEx before being stored
                    ' in the result.
                    If oField.FieldID.IsAnyOf(gmarrEncodeExFields) AndAlso TypeOf (oRowCompare(oField)) Is String Then
                        oResult.SetFieldData(oField, mdDeEncode.EncodeEx(oRowCompare.FieldData(oField).Text, False))
                    Else
                        oResult.SetFieldData(oField, oRowCompare(oField))
                    End If
                End If
            Else
                If bIncludeOrphanFields Then
                    oResult.SetFieldData(oField, Me(oField))
                End If
            End If
        Next

        Return oResult
    End Function

    ''' <summary>
    ''' Float fields (type read from fielddata2) compare as decimals within GetMinAbsDifference, and
    ''' two Nothing values are equal. Other non-BLOB fields (type read from fielddata1) compare
    ''' Text, optionally after FixCrLf. BLOBs treat Nothing and an empty array alike, then compare
    ''' byte by byte.
    ''' </summary>
    Public Shared Function FieldDataEqual(fielddata1 As clFieldData, fielddata2 As clFieldData, Optional bIgnoreCrLfDifferences As Boolean = False) As Boolean
        If fielddata2.Field.FieldType = mdFieldmap.enFieldType.enFloat Then
            Dim val1 As Decimal? = fielddata1.ValueDecimalNullable
            Dim val2 As Decimal? = fielddata2.ValueDecimalNullable
            If val1.HasValue AndAlso val2.HasValue Then
                Return Math.Abs(val1.Value - val2.Value) < GetMinAbsDifference(fielddata2.Field)
            ElseIf val1.HasValue OrElse val2.HasValue Then
                Return False
            Else
                Return True
            End If
        ElseIf fielddata1.Field.FieldType <> mdFieldmap.enFieldType.enBLOB Then
            'im Text vergleichen:
            If fielddata1.Text = fielddata2.Text Then
                Return True
            ElseIf bIgnoreCrLfDifferences Then
                Return mdDeEncode.FixCrLf(fielddata1.Text) = mdDeEncode.FixCrLf(fielddata2.Text)
            Else
                Return False
            End If
        Else
            Dim val1 As Byte() = GetBinaryFieldValue(fielddata1.Value)
            Dim val2 As Byte() = GetBinaryFieldValue(fielddata2.Value)
            If val1 Is Nothing AndAlso val2 Is Nothing Then
                Return True
            ElseIf val1 Is Nothing OrElse val2 Is Nothing Then
                Return False
            ElseIf val1.Length <> val2.Length Then
                Return False
            Else
                For i = 0 To val1.Length - 1
                    If val1(i) <> val2(i) Then
                        Return False
                    End If
                Next
                Return True
            End If
        End If
    End Function
    ''' <summary>
    ''' For "N" formats with more than six decimals, the tolerance is one tenth of the last shown
    ''' digit: "N8" gives 1/10^9. Any other format, such as "N2", uses 0.0000001.
    ''' </summary>
    Private Shared Function GetMinAbsDifference(oField As mdFieldmap.FieldMap.Entry) As Decimal
        If mdTools.IsNotEmpty(oField.FieldFormat) AndAlso oField.FieldFormat.StartsWith("N"c) AndAlso mdTypes.MakeInt(oField.FieldFormat.Substring(1)) > 6 Then
            Return CDec(1.0 / Math.Pow(10, mdTypes.MakeInt(oField.FieldFormat.Substring(1)) + 1))
        Else
            Return 0.0000001D
        End If
    End Function

    ''' <summary>
    ''' A zero-length array is treated as Nothing, so an empty BLOB equals a missing one.
    ''' </summary>
    Private Shared Function GetBinaryFieldValue(oValue As Object) As Byte()
        If oValue Is Nothing Then
            Return Nothing
        Else
            Dim result = DirectCast(oValue, Byte())
            If result.Length = 0 Then
                Return Nothing
            Else
                Return result
            End If
        End If
    End Function

    ''' <summary>
    ''' The copy is made through CopyTo, which may also give this row a snapshot if it is ready and
    ''' has none.
    ''' </summary>
    Public Overridable Function Clone() As clRowData
        Dim result As New clRowData
        CopyTo(result)
        Return result
    End Function

    ''' <summary>
    ''' Fields and the value array are copied, but the value objects themselves are shared.
    ''' OriginalRow and InitialFillFinished are shared by reference, while sub-rows are cloned one
    ''' by one.
    ''' </summary>
    Public Sub CopyTo(oOut As clRowData)
        oOut.Fields.Clear()
        oOut.Fields.AddRange(Me.Fields)
        oOut.RawData = CType(Me.RawData.Clone, Object())
        oOut.Identifier = Me.Identifier

        'Anm: Statusdruchgriff muss vor Zuweisung des OriginalRow erfolgen
        If Status = enRowStatus.enReady AndAlso OriginalRow Is Nothing Then
            mdQueryTime = Date.Now
            OriginalRow = CloneForQueryData()
        End If

        oOut.mdQueryTime = QueryTime
        oOut.OriginalRow = OriginalRow
        ' OriginalRow is assigned before Status, so the Status setter finds a snapshot on the copy
        ' and does not take another one.
        oOut.Status = Status
        oOut.FillStyle = FillStyle
        oOut.WasNewRow = WasNewRow
        If moSubRows Is Nothing Then
            oOut.moSubRows = Nothing
        Else
            For Each oSubRow In moSubRows
                oOut.SubRows.Add(oSubRow.Clone)
            Next
        End If
        oOut.mReplicationDate = mReplicationDate
        oOut.mChanged = mChanged
        oOut.InitialFillFinished = InitialFillFinished
    End Sub

    ''' <summary>
    ''' Builds a flat snapshot. Assigning the snapshot to its own OriginalRow marks it
    ''' IsQueryDataRow, so SetQueryInfo never recurses into it. Sub-rows are shared, not cloned.
    ''' </summary>
    Private Function CloneForQueryData() As clRowData
        Dim oOut As New clRowData
        oOut.Fields.AddRange(Me.Fields)
        oOut.RawData = CType(Me.RawData.Clone, Object())
        oOut.Identifier = Me.Identifier
        oOut.mdQueryTime = Date.Now
        oOut.OriginalRow = oOut
        oOut.Status = Me.Status
        oOut.FillStyle = Me.FillStyle
        oOut.WasNewRow = Me.WasNewRow
        If moSubRows Is Nothing Then
            oOut.moSubRows = Nothing
        Else
            oOut.SubRows.AddRange(Me.moSubRows)
        End If
        oOut.mReplicationDate = mReplicationDate
        oOut.mChanged = mChanged
        oOut.InitialFillFinished = InitialFillFinished

        Return oOut
    End Function

    ''' <summary>
    ''' The new key comes from the shared counter for this table ID.
    ''' </summary>
    Public Function CloneRowForAddNew(oDataEngine As clDataEngine) As clRowData
        Return CloneForAddNew(clCounter.GetInstance.CounterValue(oDataEngine, Me.TableID))
    End Function

    Public Function CloneRowForAddNew(oDataBlock As clDataBlock) As clRowData
        Return CloneForAddNew(clCounter.GetInstance.CounterValue(oDataBlock, Me.TableID))
    End Function

    ''' <summary>
    ''' Clones the row and clears the fields configured for cloning. Obsolete fields are removed
    ''' from Fields. The row is then marked as changed, unreplicated and to be added, with the new
    ''' key. Creation and modification are stamped with the current user, and verification, hashes,
    ''' external IDs and versions are reset.
    ''' </summary>
    Public Function CloneForAddNew(strNewKey As String) As clRowData
        Dim strFields() As String
        Dim strIgnoredFieldID As String
        Dim strTargetField As String
        Dim strTarget As String

        Dim oRow As clRowData
        oRow = Me.Clone

        'Felder mit bestimmten Werten füllen
        strFields = mdGlobals.Settings.DBProps.IgnoreFieldsForCloning
        For Each strTarget In strFields
            ' Entries have the form "TableID,field,field": for table "29" the entry "29,29650"
            ' clears field 29650.
            If strTarget.StartsWith(oRow.TableID & ",") Then
                For Each strTargetField In strTarget.Split(",").Skip(1)
                    oRow.SetFieldData(strTargetField, Nothing, False)
                Next
            End If
        Next

        'Overarchingly abandoned fields
        Dim arrObsoleteFields = mdFieldmap.ObsoleteAddressFields(oRow.TableID)
        ' RemoveField shifts the remaining values left through ItemRemoved, so the positions of
        ' later fields change.
        For Each strIgnoredFieldID In arrObsoleteFields
            If mdGlobals.FieldMap.ContainsKey(strIgnoredFieldID) AndAlso oRow.ContainsField(strIgnoredFieldID) Then
                oRow.RemoveField(mdGlobals.FieldMap.Item(strIgnoredFieldID)) 'removes from ui, otherwise data might be invisible to user. Values in storage remain in storage.
            End If
        Next

        Dim arrObsoleteMandatorFields = mdFieldmap.ObsoleteAccountingMandatorFields(oRow.TableID)
        For Each strIgnoredFieldID In arrObsoleteMandatorFields
            If mdGlobals.FieldMap.ContainsKey(strIgnoredFieldID) AndAlso oRow.ContainsField(strIgnoredFieldID) Then
                oRow.RemoveField(mdGlobals.FieldMap.Item(strIgnoredFieldID)) 'removes from ui, otherwise data might be invisible to user. Values in storage remain in storage.
            End If
        Next


        'Schlüsselfelder
        oRow.Status = enRowStatus.enPreparedForAdding

        'Soll replizieren
        oRow.ReplicationDate = Nothing

        'Als geändert kennzeichnen
        oRow.Changed = True

        'Den neuen Schlüssel abspeichern
        oRow.Key = strNewKey

        'Als Hinzufügen kennzeichnen
        oRow.Status = clRowData.enRowStatus.enPreparedForAdding

        ' Creation and modification use the logged-in user's ID, or the domain user name when
        ' nobody is logged in.
        If oRow.Table.ContainsCreatedColumns Then
            oRow.SetFieldData(oRow.Table.CreatedField, Now())
            oRow.SetFieldData(oRow.Table.CreatedUserField, If(mdGlobals.User IsNot Nothing, mdGlobals.User.UserID, mdActiveDirectory.GetUserNameWithDomain()))
        End If
        If oRow.Table.ContainsModifiedColumns Then
            oRow.SetFieldData(oRow.Table.ModifiedField, Now())
            oRow.SetFieldData(oRow.Table.ModifiedUserField, If(mdGlobals.User IsNot Nothing, mdGlobals.User.UserID, mdActiveDirectory.GetUserNameWithDomain()))
        End If

        If oRow.Table.ContainsVerifiedColumns Then
            'New entry not verified yet.
            oRow.SetFieldData(oRow.Table.VerifiedField, Nothing)
            oRow.SetFieldData(oRow.Table.VerifiedUserField, Nothing)
        End If
        If oRow.Table.ContainsConfigGroupColumn Then
            oRow.ConfigGroup = ConfigGroup
        End If
        If oRow.Table.ContainsConfigHashColumn Then
            oRow.SetFieldData(oRow.Table.ConfigHashField, Nothing)
        End If
        If oRow.Table.ContainsConfigPathColumn Then
            oRow.SetFieldData(oRow.Table.ConfigPathField, Nothing)
        End If
        If oRow.Table.ContainsExtIDColumn Then
            oRow.SetFieldData(oRow.Table.ExtIDField, Nothing)
        End If
        If oRow.Table.ContainsHideLogColumn Then
            oRow.SetFieldData(oRow.Table.HideLogField, False)
        End If
        If oRow.Table.ContainsReadOnlyColumn Then
            oRow.SetFieldData(oRow.Table.ReadOnlyField, False)
        End If
        If oRow.Table.ContainsVersionColumn Then
            oRow.SetFieldData(oRow.Table.VersionField, Nothing)
        End If
        Return oRow
    End Function

    ''' <summary>
    ''' Fills the creation stamps only when they are missing or empty, so existing stamps survive
    ''' later saves. The user is strUser, else the current user's ID.
    ''' </summary>
    Public Sub SetCreatedData(Optional strUser As String = Nothing)
        If Table.ContainsCreatedColumns Then
            If Not Fields.Contains(Table.CreatedField) OrElse FieldData(Table.CreatedField).Value Is Nothing Then
                SetFieldData(Table.CreatedField, Now)
            End If
            If Not Fields.Contains(Table.CreatedUserField) OrElse String.IsNullOrEmpty(FieldData(Table.CreatedUserField).ValueStringNullable) Then
                SetFieldData(Table.CreatedUserField, mdTools.Coalesce(strUser, mdGlobals.User?.UserID))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Always overwrites the modification stamps, falling back to "System" as the user. On an XML
    ''' transfer server the replication date is stamped as well.
    ''' </summary>
    Public Sub SetModifiedData(Optional strUser As String = Nothing)
        If Table.ContainsModifiedColumns Then
            SetFieldData(Table.ModifiedField, Now)
            SetFieldData(Table.ModifiedUserField, mdTools.Coalesce(strUser, If(mdGlobals.User IsNot Nothing, mdGlobals.User.UserID, "System")))
            If mdGlobals.Settings.DBProps.ActAsXmltransferServer.Value Then
                SetFieldData(Table.ReplicationDateField, Now)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears both verification fields when the table has them.
    ''' </summary>
    Public Sub RemoveVerifiedData()
        If Table.ContainsVerifiedColumns Then
            'New entry not verified yet.
            SetFieldData(Table.VerifiedField, Nothing)
            SetFieldData(Table.VerifiedUserField, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Clears the version field when the table has one.
    ''' </summary>
    Public Sub RemoveVersionData()
        If Table.ContainsVersionColumn Then
            SetFieldData(Table.VersionField, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Drops the snapshot. The next change to enReady through the Status setter takes a fresh one.
    ''' </summary>
    Friend Sub RemoveQueryData()
        OriginalRow = Nothing
        mdQueryTime = Nothing
    End Sub

    ''' <summary>
    ''' Takes a fresh snapshot of the current values. Its Status setter takes no snapshot of its
    ''' own, because CloneForQueryData has already marked it.
    ''' </summary>
    Friend Sub SetQueryData()
        OriginalRow = CloneForQueryData()
        OriginalRow.Status = enRowStatus.enReady
        mdQueryTime = Date.Now
    End Sub

    ''' <summary>
    ''' False without a snapshot. Otherwise the snapshot is diffed against the current row without
    ''' orphans, so only value changes in fields present in both count, and fields added or removed
    ''' since the snapshot do not.
    ''' </summary>
    Public Function IsChanged() As Boolean
        Return OriginalRow IsNot Nothing AndAlso OriginalRow.Diff(Me).Fields.Count > 0
    End Function

    ''' <summary>
    ''' A verified date counts as verified whatever its value. Tables without the columns always
    ''' return False.
    ''' </summary>
    Public Function IsVerfied() As Boolean
        If Table.ContainsVerifiedColumns Then
            Return FieldData(Table.VerifiedField).ValueDateNullable.HasValue
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' New row marked for adding. The key comes from the counter only when the key field is an
    ''' AutoCounterXP field. The owner is the table's default for the key and the optional owner
    ''' given.
    ''' </summary>
    Public Shared Function GetRowForAddNew(DataBlock As clDataBlock, tbl As mdFieldmap.TableMap.Entry, Optional strOwner As String = Nothing) As clRowData
        Dim oRow As New clRowData(tbl)
        oRow.Status = enRowStatus.enPreparedForAdding
        If tbl.KeyField.FieldType = mdFieldmap.enFieldType.enAutoCounterXP Then
            oRow.SetAutoCounterKey(tbl, DataBlock)
        End If
        oRow.Owner = tbl.DefaultOwner(New clRowIdentifier(oRow.Key, strOwner, tbl))
        Return oRow
    End Function

    ''' <summary>
    ''' The global exclude list is copied with ToList, so the removals below do not change the
    ''' shared list. The XML is sorted, indented, skips empty and non-data fields, includes sub-rows
    ''' and carries the version attribute.
    ''' </summary>
    Public Function ToConfigXML() As String
        Dim arrExcludeFields As List(Of String) = mdConfigurationManagement.ExcludeFields.ToList() 'Clone list!

        If Me.TableID = "90" Then 'MD_Menu da dürfen unsere Ebenenstrukturen oder Auswahlattribute bestehen bleiben
            If Me.FieldData("90801").ValueString = "10" Then 'solange es Menüebenen sind
                'auswahlattribute:
                arrExcludeFields.Remove("90810")
                arrExcludeFields.Remove("90811")

            End If
        ElseIf Me.TableID = "29" Then
            If Me.FieldData("29650").ValueString.Equals(mdGlobals.Settings.UID) _
               OrElse Me.FieldData("29650").ValueString.Equals("configuration") _
                Then
                arrExcludeFields.Remove("29650")
            End If
        End If

        Return Me.ToXML(False, True, True, True, True, True, arrExcludeFields.ToArray, True, False)
    End Function


    ''' <summary>
    ''' Builds one "row" element with a child named "_" plus the field ID for each written field;
    ''' the underscore is needed because XML names cannot start with a digit. bCreateValidXml adds
    ''' version="2", which makes _FromXML parse the values with XmlValue.
    ''' </summary>
    Public Function ToXML(Optional bHideBlobs As Boolean = False,
                          Optional bSkipNonDataFields As Boolean = False,
                          Optional bIncludeSubRows As Boolean = False,
                          Optional bBeautifyXML As Boolean = False,
                          Optional bSortFields As Boolean = False,
                          Optional bSkipEmptyFields As Boolean = False,
                          Optional arrSkipFieldIds As String() = Nothing, Optional bCreateValidXml As Boolean = False, Optional bIncludeOriginalRow As Boolean = False) As String

        Dim oXmlDocument As New XmlDocument
        Dim oRowNode As XmlNode

        oRowNode = oXmlDocument.CreateElement("row")
        oXmlDocument.AppendChild(oRowNode)

        If bCreateValidXml Then
            Dim oVersionAttribute As XmlAttribute
            oVersionAttribute = oXmlDocument.CreateAttribute("version")
            oVersionAttribute.Value = "2" 'größer als 1!
            oRowNode.Attributes.Append(oVersionAttribute)
        End If

        Dim oFields As IEnumerable(Of mdFieldmap.FieldMap.Entry) = Me.Fields
        If bSortFields Then
            oFields = From v In Me.Fields Order By v.FieldID
        End If
        For Each oEntry As mdFieldmap.FieldMap.Entry In oFields
            If oEntry IsNot Nothing Then
                ' With bSkipNonDataFields, all normal fields are kept, but special fields only
                ' when their ID ends with one of the listed suffixes.
                If Not bSkipNonDataFields _
                    OrElse Not oEntry.IsSpecialField _
                    OrElse oEntry.FieldID.EndsWith("000") _
                    OrElse oEntry.FieldID.EndsWith("100") _
                    OrElse oEntry.FieldID.EndsWith("200") _
                    OrElse oEntry.FieldID.EndsWith("912") _
                    OrElse oEntry.FieldID.EndsWith("999") _
                    OrElse oEntry.FieldID.EndsWith("916") _
                    OrElse oEntry.FieldID.EndsWith("918") Then 'storagepath, bereich
                    Dim oFieldData = Me.FieldData(oEntry)
                    If Not oFieldData.Empty OrElse Not bSkipEmptyFields Then
                        If (arrSkipFieldIds Is Nothing OrElse Not oFieldData.FieldID.IsAnyOf(arrSkipFieldIds)) Then
                            Dim oNode As XmlElement

                            ' The element is appended before the value check, so a value rejected
                            ' by IsBad still produces an empty element.
                            oNode = oXmlDocument.CreateElement("_" & oFieldData.FieldID)
                            oRowNode.AppendChild(oNode)

                            If Not mdTypes.IsBad(oFieldData.Value) Then
                                ' When the default archive storage is not a real filesystem,
                                ' values of the listed path fields that start with the first URI
                                ' scheme tested, and not with the second, are replaced by the
                                ' final storage file name built from the row and the file's
                                ' extension. Only the local copy oFieldData changes; the row keeps
                                ' its value.
                                If oEntry.FieldID.IsAnyOf(New String() {"7Q801", "72007", "70007", "7A007", "71007", "55007", "28007", "27007"}) AndAlso Not clArchiveStorage.DefaultStorage.IsRealFilesystem Then
                                    If Not FieldData(oEntry).Empty Then
                                        If FieldData(oEntry).ValueString.StartsWithCI("elodms://") Then
                                            ' easydms objectpfade enthalten oft relative Pfade, die wir beim Versenden über die API zum Auflösen noch verwenden müssen  
                                            ' -> muss später im xp2api-Prozess interpretiert werden.. dort ist leider das Verarbeiten von relativen pfaden noch nicht implementiert
                                            If Not FieldData(oEntry).ValueString.StartsWithCI(String.Format("{0}://", "easydms")) Then
                                                oFieldData.Value = clArchiveStorage.FormatFinalStorageFileName(Me, String.Empty, New clFileName(oFieldData.ValueString).Extension)
                                            End If
                                        End If
                                    End If
                                End If

                                If bHideBlobs AndAlso oEntry.FieldType = mdFieldmap.enFieldType.enBLOB Then
                                    ' Writes an MD5 hash in place of the BLOB contents, so rows
                                    ' can be compared without shipping the binary data.
                                    oNode.InnerText = "MD5:" & clCryptoAPI.CreateHash(CType(oFieldData.Value, Byte()))
                                Else
                                    ' Valid XML always uses XmlValue. Otherwise values are written
                                    ' as Text, except stored Date values, which use XmlValue so
                                    ' they do not depend on the culture.
                                    If bCreateValidXml Then
                                        oNode.InnerText = oFieldData.XmlValue
                                    Else
                                        If TypeOf oFieldData.RawValue Is Date Then
                                            oNode.InnerText = oFieldData.XmlValue
                                        Else
                                            oNode.InnerText = oFieldData.Text
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        'sub-rows abarbeiten
        If bIncludeSubRows Then
            ' SubRows creates an empty list when none exists, so this check mainly tests the
            ' count. Each sub-row is serialized with the same options, never indented, and parsed
            ' back in as a fragment.
            If Me.SubRows IsNot Nothing AndAlso Me.SubRows.Count > 0 Then
                Dim oSubRowsNode As XmlElement

                oSubRowsNode = oXmlDocument.CreateElement("subrows")
                oRowNode.AppendChild(oSubRowsNode)
                For Each oSubRow In Me.SubRows
                    Dim strSubRowsXml As String
                    strSubRowsXml = oSubRow.ToXML(bHideBlobs, bSkipNonDataFields, bIncludeSubRows, False, bSortFields, bSkipEmptyFields, arrSkipFieldIds, bCreateValidXml:=bCreateValidXml)
                    Dim oDocFrag = oXmlDocument.CreateDocumentFragment()
                    oDocFrag.InnerXml = strSubRowsXml
                    oSubRowsNode.AppendChild(oDocFrag)

                Next
            End If
        End If

        ' The snapshot is nested one level only, since it is written with bIncludeOriginalRow
        ' False. Its query time is written with the default culture format, and _FromXML reads it
        ' back through MakedateNullable.
        If bIncludeOriginalRow Then
            If Me.OriginalRow IsNot Nothing Then
                Dim oOriginalRowNode As XmlElement
                oOriginalRowNode = oXmlDocument.CreateElement("OriginalRow")
                oRowNode.AppendChild(oOriginalRowNode)

                Dim strOriginalRowXml As String
                strOriginalRowXml = Me.OriginalRow.ToXML(bHideBlobs, bSkipNonDataFields, bIncludeSubRows, False, bSortFields, bSkipEmptyFields, arrSkipFieldIds, bCreateValidXml:=bCreateValidXml, bIncludeOriginalRow:=False)
                oOriginalRowNode.InnerXml = strOriginalRowXml

                oOriginalRowNode.SetAttribute("queryTime", Me.OriginalRow.QueryTime.ToString)
            End If
        End If

        ' Output is indented with one tab per level. An XmlException returns Nothing, and both
        ' writers are closed in Finally with close errors ignored.
        If bBeautifyXML Then
            Dim oStringWriter As New StringWriter
            Dim oXMLTextWriter As New XmlTextWriter(oStringWriter)
            Try
                oXMLTextWriter.Formatting = System.Xml.Formatting.Indented
                oXMLTextWriter.IndentChar = ControlChars.Tab
                oXMLTextWriter.Indentation = 1
                oXmlDocument.WriteContentTo(oXMLTextWriter)
                oXMLTextWriter.Flush()
                Return oStringWriter.ToString()
            Catch ex As XmlException
                Return Nothing
            Finally
                Try
                    oStringWriter.Close()
                Catch iex As Exception
                    mdLogger.SilentlyIgnoreException(iex)
                End Try
                Try
                    oXMLTextWriter.Close()
                Catch iex As Exception
                    mdLogger.SilentlyIgnoreException(iex)
                End Try
            End Try
        Else
            Return oXmlDocument.OuterXml
        End If
    End Function

    ''' <summary>
    ''' Classic mode passes each element's text through the clFieldData constructor, so values are
    ''' formatted and converted like user input.
    ''' </summary>
    Public Sub FromOldGermanXML(strXML As String)
        _FromXML(strXML, True)
    End Sub

    ''' <summary>
    ''' Valid mode parses each element through XmlValue, which expects invariant numbers and
    ''' sortable dates.
    ''' </summary>
    Public Sub FromValidXML(strXML As String)
        _FromXML(strXML, False)
    End Sub

    ''' <summary>
    ''' A version attribute of 2 or more forces valid mode whatever the argument says, and the mode
    ''' passes on to sub-rows and the snapshot. Each element is handled by name: "subrows" become
    ''' child rows, "OriginalRow" becomes the snapshot, and any other element is treated as a field.
    ''' </summary>
    Private Sub _FromXML(strXML As String, Optional bIsClassicGermanXML As Boolean = True)
        Dim oXmlDoc As XmlDocument
        oXmlDoc = New XmlDocument
        oXmlDoc.InnerXml = strXML

        If mdTypes.MakeInt(oXmlDoc.DocumentElement.Attributes("version")?.Value) >= 2 Then
            bIsClassicGermanXML = False
        End If

        For Each oXmlRowEntry As XmlNode In oXmlDoc.DocumentElement.ChildNodes
            If oXmlRowEntry.Name = "subrows" Then
                For Each oSubNode As XmlNode In oXmlRowEntry.ChildNodes
                    Dim oSubRow As clRowData
                    oSubRow = New clRowData
                    oSubRow._FromXML(oSubNode.OuterXml, bIsClassicGermanXML)
                    Me.SubRows.Add(oSubRow)
                Next
            End If

            If oXmlRowEntry.Name = "OriginalRow" Then
                Dim oOriginalRow As New clRowData
                oOriginalRow._FromXML(oXmlRowEntry.InnerXml, bIsClassicGermanXML)
                Me.OriginalRow = oOriginalRow
                Dim oQueryTime As Date? = Nothing
                oQueryTime = mdTypes.MakedateNullable(oXmlRowEntry.Attributes("queryTime")?.Value, Nothing)
                If oQueryTime.HasValue Then
                    OriginalRow.mdQueryTime = oQueryTime.Value
                End If
            Else
                Dim strFieldID As String
                ' Element names carry a leading underscore, so removing the first character gives
                ' the field ID.
                strFieldID = oXmlRowEntry.Name.Substring(1)

                'Verbieten wir Mio. selektoren herzustellen: (lasst das);
                If strFieldID.EndsWith("902") Then
                    Continue For
                End If

                ' Elements with IDs not in the global field map are ignored. When Table is not set
                ' yet, it is taken from the first known field.
                If mdGlobals.FieldMap.ContainsKey(strFieldID) Then
                    Dim oEntry As mdFieldmap.FieldMap.Entry
                    Dim oFielddata As clFieldData
                    oEntry = mdGlobals.FieldMap.Item(strFieldID)
                    oFielddata = New clFieldData
                    If Not bIsClassicGermanXML Then
                        oFielddata = New clFieldData(oEntry, Nothing)
                        oFielddata.XmlValue = oXmlRowEntry.InnerText
                    Else
                        oFielddata = New clFieldData(oEntry, oXmlRowEntry.InnerText)
                    End If

                    'wenn Tabelle nicht gesetzt, dann aus ersten Datenfeld entnehmen
                    If Table Is Nothing Then
                        Table = oEntry.Table
                    End If

                    SetFieldData(oFielddata)
                End If
            End If
        Next
        ' Becoming enReady last means a snapshot taken here already holds the loaded values. When
        ' the XML carried an OriginalRow, that one is kept instead.
        Status = enRowStatus.enReady
    End Sub

    ''' <summary>
    ''' Each row is written with the version attribute and separated by a newline inside one rowset
    ''' element. bBeautifyXML indents each row individually.
    ''' </summary>
    Public Shared Function RowListToXML(
                                 oRows As IEnumerable(Of clRowData),
                                 Optional bHideBlobs As Boolean = False,
                                 Optional bSkipNonDataFields As Boolean = False,
                                 Optional bIncludeSubRows As Boolean = False,
                                 Optional bBeautifyXML As Boolean = False,
                                 Optional bSortFields As Boolean = False,
                                 Optional bSkipEmptyFields As Boolean = False,
                                 Optional arrSkipFieldIds As String() = Nothing) As String

        Dim strResult As String
        strResult = "<rowset>"
        For Each row In oRows
            strResult = strResult & ControlChars.NewLine & row.ToXML(bHideBlobs, bSkipNonDataFields, bIncludeSubRows, bBeautifyXML, bSortFields, bSkipEmptyFields, arrSkipFieldIds, True, False)
        Next
        strResult = strResult & ControlChars.NewLine & "</rowset>"
        Return strResult
    End Function

    ''' <summary>
    ''' Each row is serialized with ToConfigXML and the results are concatenated inside one rowset
    ''' element.
    ''' </summary>
    Public Shared Function RowListToConfigXML(
                                                oRows As IEnumerable(Of clRowData)
                                              ) As String
        Dim oRow As clRowData
        Dim strResult As String
        strResult = "<rowset>"
        For Each oRow In oRows
            strResult = strResult & ControlChars.NewLine & oRow.ToConfigXML
        Next
        strResult = strResult & ControlChars.NewLine & "</rowset>"
        Return strResult
    End Function

    ''' <summary>
    ''' Each child of the root becomes a row. bIsClassicGermanXML is only the default, since a
    ''' version attribute on a row switches that row to valid mode.
    ''' </summary>
    Public Shared Function RowListFromValidXML(strXML As String, Optional bIsClassicGermanXML As Boolean = True) As IEnumerable(Of clRowData)
        Dim oResultList As New List(Of clRowData)
        Dim oXmlDoc As XmlDocument = New XmlDocument

        oXmlDoc.InnerXml = strXML
        For Each oXmlRowEntry As XmlNode In oXmlDoc.DocumentElement.ChildNodes
            Dim oRow As New clRowData
            oRow._FromXML(oXmlRowEntry.OuterXml, bIsClassicGermanXML)
            oResultList.Add(oRow)
        Next

        Return oResultList
    End Function

    ''' <summary>
    ''' Reads the whole stream into one string and parses it with the classic default.
    ''' </summary>
    Public Shared Function RowListFromValidXML(oStream As IO.Stream) As IEnumerable(Of clRowData)
        Return RowListFromValidXML(New IO.StreamReader(oStream).ReadToEnd, True)
    End Function

    ''' <summary>
    ''' Columns are resolved once. Each row gets its own copy of the field list and is decoded
    ''' immediately. Becoming enReady lets each row take its snapshot.
    ''' </summary>
    Public Shared Function RowListFromDataReader(oTable As mdFieldmap.TableMap.Entry, oReader As DbDataReader) As List(Of clRowData)
        Dim oRowList As New List(Of clRowData)
        Dim oFieldList As New clRowData.clFieldList

        If oReader Is Nothing Then
            Throw New MimevelException("RowListFromDataReader: oReader is nothing")
        End If

        For i = 0 To oReader.FieldCount - 1
            oFieldList.Add(mdGlobals.FieldMap.FieldbyRealName(oReader.GetName(i)))
        Next
        Dim keyIndex As Integer
        keyIndex = oFieldList.IndexOf(oTable.KeyField)
        Dim ownerIndex As Integer
        ownerIndex = oFieldList.IndexOf(oTable.OwnerField)
        Do While oReader.Read
            Dim arrData(oReader.FieldCount - 1) As Object
            oReader.GetValues(arrData)

            Dim oRow As New clRowData(New clRowIdentifier(arrData(keyIndex).ToString(), arrData(ownerIndex).ToString(), oTable), arrData)
            oRow.Fields = New clRowData.clFieldList(oFieldList)
            oRow.DecodeRow()
            oRow.Status = clRowData.enRowStatus.enReady

            oRowList.Add(oRow)
        Loop
        Return oRowList
    End Function

    ''' <summary>
    ''' Accepts only rows of table "94". Field 94001 gives the target table ID, and field 94003
    ''' holds the row's XML, which is one of the IDs DBData stores undecoded. The result is marked
    ''' for adding, so Save goes through AddNewData.
    ''' </summary>
    Public Shared Function ConvertDeletedRecord(oDeletedRow As clRowData) As clRowData
        If oDeletedRow.TableID <> "94" Then
            Throw New MimevelException("Nur Datensätze aus der DL_Deleted-Tabelle dürfen übergeben werden")
        End If
        Dim newRow = New clRowData() With {.TableID = oDeletedRow.FieldData("94001").ValueString}
        newRow.FromOldGermanXML(oDeletedRow.FieldData("94003").ValueString)
        newRow.Status = clRowData.enRowStatus.enPreparedForAdding
        Return newRow
    End Function

    'V6-Klasse mit der Arbeitsweise von V5
    'Datensätze können SubZeilen haben
    Public moSubRows As List(Of clRowData)
    ''' <summary>
    ''' Created lazily on first access. moSubRows stays Nothing until then, which the copy methods
    ''' check before touching sub-rows.
    ''' </summary>
    Public Property SubRows As List(Of clRowData)
        Get
            If moSubRows Is Nothing Then
                moSubRows = New List(Of clRowData)
            End If
            Return moSubRows
        End Get
        Set(value As List(Of clRowData))
            moSubRows = value
        End Set
    End Property

    ''' <summary>
    ''' Values parallel to Fields. Anyone replacing this array must keep it as long as Fields.
    ''' </summary>
    Public RawData() As Object = Array.Empty(Of Object)()
    ''' <summary>
    ''' WithEvents, so assigning a new list moves the SizeChanged and ItemRemoved handlers to that
    ''' list.
    ''' </summary>
    Public WithEvents Fields As New clFieldList
    ''' <summary>
    ''' True by default, so values set from code count as decoded. Constructors that read from the
    ''' database set False so the first access decodes.
    ''' </summary>
    Public Decoded As Boolean = True
    Friend Tag As Object
    ''' <summary>
    ''' Copied by CopyTo and CloneForQueryData.
    ''' </summary>
    Public WasNewRow As Boolean = False

    ''' <summary>
    ''' Equality is decided by the identifier comparison of the base class.
    ''' </summary>
    Public Function IEquatable_Equals(other As clRowIdentifier) As Boolean Implements IEquatable(Of clRowIdentifier).Equals
        Return Compare(other)
    End Function
    ''' <summary>
    ''' Orders by the identifiers' FullID with String.Compare, which compares culture-sensitively.
    ''' </summary>
    Public Function CompareTo(other As clRowData) As Integer Implements IComparable(Of clRowData).CompareTo
        Return String.Compare(Me.Identifier.FullID, other.Identifier.FullID)
    End Function
    Public Function IEquatable_Equals(other As clRowData) As Boolean Implements IEquatable(Of clRowData).Equals
        Return Compare(other.Identifier)
    End Function

    Public Overrides Function Equals(other As Object) As Boolean
        If TypeOf other Is clRowData Then
            Return IEquatable_Equals(DirectCast(other, clRowData))
        ElseIf TypeOf other Is clRowIdentifier Then
            Return IEquatable_Equals(DirectCast(other, clRowIdentifier))
        Else
            Return MyBase.Equals(other)
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return MyBase.GetHashCode()
    End Function

    ''' <summary>
    ''' enReady rows are updated. enPreparedForAdding rows are inserted and then set to enReady,
    ''' which takes a snapshot if none exists. An enEmpty row throws.
    ''' </summary>
    Public Overridable Sub Save(DataBlock As clDataBlock, Optional oSaveSession As clDataBlock.clSaveSession = Nothing, Optional strUserName As String = Nothing)
        If oSaveSession IsNot Nothing AndAlso oSaveSession.RootObject IsNot Nothing Then
            oSaveSession.RootObject = Me.Identifier
        ElseIf oSaveSession IsNot Nothing AndAlso oSaveSession.RootObject IsNot Me.Identifier Then
            Throw New MimevelException("Das Rootobjekt der Savesession entspricht nicht dem aktuellen Datensatz")
        End If
        Select Case Status
            Case enRowStatus.enReady
                clDataEngine.UpdateData(DataBlock, Me, strUserName, oSaveSession)
            Case enRowStatus.enPreparedForAdding
                clDataEngine.AddNewData(DataBlock, Me, strUserName, oSaveSession)
                Me.Status = enRowStatus.enReady
            Case Else
                Throw New MimevelException("Status needs to be enPreparedForAdding or enReady")
        End Select
    End Sub

    ''' <summary>
    ''' Fills an empty owner with the table default, except for product- and mandator-owned tables,
    ''' before queueing the save.
    ''' </summary>
    Public Overridable Sub SaveBulk(oBulkSaver As clRowObjectsBulk)

        If String.IsNullOrEmpty(Me.Owner) AndAlso Me.Table.OwnerType <> mdFieldmap.enOwnerType.enOwnerProdukt AndAlso Me.Table.OwnerType <> mdFieldmap.enOwnerType.enOwnerMandator Then
            'dieses feld setzen, damit dieser Owner nicht von der bulkmsg verarbeitet wird. 
            Me.Owner = Me.Table.DefaultOwner()
        End If
        oBulkSaver.AddSave(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Deletes through the data engine by identifier, recursively.
    ''' </summary>
    Public Overridable Sub Delete(DataBlock As clDataBlock)
        clDataEngine.DeleteDataRecursive(DataBlock, Me.Identifier, True, Nothing)
    End Sub

    ''' <summary>
    ''' Only queues the delete; the bulk saver runs it later.
    ''' </summary>
    Public Overridable Sub DeleteBulk(oBulkSaver As clRowObjectsBulk)
        oBulkSaver.AddDelete(Me, Nothing)
    End Sub

    ''' <summary>
    ''' skipIdColumn both asks for the key first and, captured by the lambda, skips that first
    ''' value. The lambda resets it after the first call. Empty values are dropped, so K, "a", "",
    ''' "b" with skipping gives "a, b".
    ''' </summary>
    Public Function GetDefaultListValuesString(DataBlock As clDataBlock, Optional skipIdColumn As Boolean = False) As String
        Dim sb As New StringBuilder

        Array.ForEach(Me.GetDefaultListValues(DataBlock, skipIdColumn),
            Sub(f As String)
                If skipIdColumn Then
                    skipIdColumn = False
                    Return
                End If
                If Not String.IsNullOrEmpty(f) Then
                    If sb.Length > 0 Then
                        sb.Append(", ")
                    End If
                    sb.Append(f)
                End If
            End Sub)
        Return sb.ToString
    End Function

    ''' <returns>First column in default order is key column</returns>
    Public Function GetDefaultListValues(DataBlock As clDataBlock, bEnsureKeyAtFirstPosition As Boolean) As String()
        ' DataBlock is passed on so calculated list fields can be fetched from the database. Every
        ' value is trimmed.
        Dim arrFieldIDs = mdGlobals.Settings.DBProps.DefaultListFields(Me.TableID, bEnsureKeyAtFirstPosition)
        Dim result As New List(Of String)
        For Each strField In arrFieldIDs
            result.Add(mdToolsPrivate.Trim(Me.FieldData(strField, DataBlock).ValueString))
        Next
        Return result.ToArray
    End Function

    ''' <summary>
    ''' Drops the field list and values. Afterwards IndexOfField returns -1 and most other members
    ''' fail.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me.Fields = Nothing
                Me.RawData = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub
    Private disposedValue As Boolean
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Removes the first occurrence only. ItemRemoved shifts the values after it left.
    ''' </summary>
    Public Sub RemoveField(oEntry As mdFieldmap.FieldMap.Entry)
        Me.Fields.Remove(oEntry)
    End Sub

    ''' <summary>
    ''' Writes only the fields returned by ToFieldDataArray whose real name is a column of the
    ''' target row's table.
    ''' </summary>
    Public Sub WriteTo(oValueRow As DataRow)
        For Each value As clFieldData In ToFieldDataArray()
            If oValueRow.Table.Columns.Contains(value.Field.RealFieldName) Then
                oValueRow(value.Field.RealFieldName) = value.Value
            End If
        Next
    End Sub

    ''' <summary>
    ''' Visits depth first, with each row before its sub-rows: Me with sub-rows A (which has A1) and
    ''' B gives Me, A, A1, B. Reading SubRows creates an empty list on every row visited.
    ''' </summary>
    Friend Function GetSubRowsHierarchical() As List(Of clRowData)
        Dim addSubRowsHierarchical As Action(Of clRowData, List(Of clRowData))
        addSubRowsHierarchical =
            Sub(r, l)
                l.Add(r)
                For Each row In r.SubRows
                    addSubRowsHierarchical.Invoke(row, l)
                Next
            End Sub
        Dim result As New List(Of clRowData)
        addSubRowsHierarchical.Invoke(Me, result)
        Return result
    End Function

    ''' <summary>
    ''' Queries all fields of the sub-table plus any extra fields, optional filter and sort, joined
    ''' to this row by AddJoinPart. The returned rows are not added to SubRows.
    ''' </summary>
    Public Function GetSubRows(Datablock As clDataBlock, oSubTable As mdFieldmap.TableMap.Entry, Optional arrAdditionalFields As IEnumerable(Of ISQL) = Nothing, Optional oWhere As clSQLQueryNew.clFilter = Nothing, Optional oSort As clSQLQueryNew.clSortList = Nothing) As List(Of clRowData)
        Dim sql As New clSQLQueryNew(oSubTable, enSqlFlags.None)
        sql.Fields.AddRange(oSubTable.Fields)
        If arrAdditionalFields IsNot Nothing Then
            sql.Fields.AddRange(arrAdditionalFields)
        End If
        If oWhere IsNot Nothing Then
            sql.Where.Parts.Add(oWhere)
        End If
        If oSort IsNot Nothing Then
            sql.Sort = oSort
        End If
        sql.Where.AddJoinPart(Me, oSubTable)
        Dim subrows = sql.GetRows(Datablock)
        Return subrows
    End Function

    ''' <summary>
    ''' Returns True and the text value only when the field is in Fields. Otherwise strValue is left
    ''' unchanged.
    ''' </summary>
    Friend Function TryFieldDataString(strFieldID As String, ByRef strValue As String) As Boolean
        Dim oField As mdFieldmap.FieldMap.Entry
        oField = mdGlobals.FieldMap.Item(strFieldID)
        If Me.Fields.Contains(oField) Then
            strValue = Me.FieldData(oField).ValueString
            Return True
        End If
        Return False
    End Function

End Class

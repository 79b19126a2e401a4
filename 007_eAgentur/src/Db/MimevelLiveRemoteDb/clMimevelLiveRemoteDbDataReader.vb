' Exposes a result fetched from the remote API as a forward-only DbDataReader over a single result
' set. Column names and type names come from arrays on the result object, and the rows come from
' its Rows list. Read advances rowIdx and caches the current row in curRow, which the typed
' getters, both indexers, GetValues and IsDBNull all read. The typed getters convert the stored
' object with Convert instead of casting it, so a stored string "42" also works with GetInt32. A
' Nothing result acts as an empty reader: Read returns False and FieldCount and RecordsAffected
' are 0.
Imports System.Data.Common
Imports System.Globalization

Namespace Db.MimevelLiveRemoteDb
    Friend Class clMimevelLiveRemoteDbDataReader
        Inherits DbDataReader

        ''' <summary>
        ''' Data is Nothing when no result was produced. Read, FieldCount, HasRows and
        ''' RecordsAffected guard against that case; the other members assume Data is set.
        ''' </summary>
        Private Data As clDBLayerMimevelLiveRemoteDb.clExecuteRemoteDbApiFunctionResult
        Private curRow As Object()
        Private mbIsClosed As Boolean
        ''' <summary>
        ''' rowIdx starts at -1 so the first Read moves to row 0. curRow stays Nothing until then,
        ''' so value getters may only be used after a Read that returned True.
        ''' </summary>
        Private rowIdx As Int32

        Public Sub New(oResult As clDBLayerMimevelLiveRemoteDb.clExecuteRemoteDbApiFunctionResult)
            MyBase.New()

            Data = oResult
            mbIsClosed = False
            curRow = Nothing
            rowIdx = -1
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Close only sets the flag that IsClosed reports. Dispose adds nothing beyond the base
        ''' class.
        ''' </summary>
        Public Overrides Sub Close()
            Me.mbIsClosed = True
            MyBase.Close()
        End Sub

        Public Overrides Function GetDataTypeName(ordinal As Integer) As String
            Return Me.Data.ColumnTypes(ordinal)
        End Function

        ''' <summary>
        ''' This enumerates the raw row arrays of Data, independent of the position reached by Read.
        ''' </summary>
        Public Overrides Function GetEnumerator() As IEnumerator
            Return Me.Data.Rows.GetEnumerator
        End Function

        ''' <summary>
        ''' The catch returns String whenever the lookup throws, including when ordinal lies outside
        ''' ColumnTypes. A well-formed but unknown type name does not throw; Type.GetType returns
        ''' Nothing for it instead.
        ''' </summary>
        Public Overrides Function GetFieldType(ordinal As Integer) As Type
            Try
                Return Type.GetType(Me.Data.ColumnTypes(ordinal))
            Catch
                Return GetType(String)
            End Try
        End Function

        Public Overrides Function GetName(ordinal As Integer) As String
            Return Me.Data.ColumnNames(ordinal)
        End Function

        ''' <summary>
        ''' The name must match exactly, as Array.IndexOf requires, and a name that is not found
        ''' gives -1.
        ''' </summary>
        Public Overrides Function GetOrdinal(name As String) As Integer
            Return Array.IndexOf(Of String)(Me.Data.ColumnNames, name)
        End Function

        Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
            ' Convert.ToBoolean accepts the strings "True" and "False" in any case, and it turns
            ' any nonzero number into True.
            Return Convert.ToBoolean(Me.curRow(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetByte(ordinal As Integer) As Byte
            Return Convert.ToByte(Me.curRow(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
            Throw New NotImplementedException
        End Function

        Public Overrides Function GetChar(ordinal As Integer) As Char
            ' This uses no culture. A one-character string converts, while a longer string throws
            ' FormatException.
            Return Convert.ToChar(Me.curRow(ordinal))
        End Function

        Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
            Throw New NotImplementedException
        End Function

        Public Overrides Function GetDateTime(ordinal As Integer) As Date
            ' A text value is parsed with invariant-culture date rules rather than the thread
            ' culture.
            Return Convert.ToDateTime(Me.curRow(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
            Return Convert.ToDecimal(Me.curRow(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetDouble(ordinal As Integer) As Double
            ' Because the culture is invariant, a stored "1.5" always reads as one and a half,
            ' even where the comma is the decimal separator.
            Return Convert.ToDouble(Me.curRow(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetFloat(ordinal As Integer) As Single
            Return Convert.ToSingle(Me.curRow(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetGuid(ordinal As Integer) As Guid
            Throw New NotImplementedException
        End Function

        Public Overrides Function GetInt16(ordinal As Integer) As Short
            Return Convert.ToInt16(Me.curRow(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetInt32(ordinal As Integer) As Integer
            Return Convert.ToInt32(Me.curRow(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetInt64(ordinal As Integer) As Long
            Return Convert.ToInt64(Me.curRow(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetString(ordinal As Integer) As String
            Return Convert.ToString(Me.curRow(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetValue(ordinal As Integer) As Object
            Return Me.curRow(ordinal)
        End Function

        ''' <summary>
        ''' This copies as many values as both arrays can hold. With a 3-value row and a 5-slot
        ''' array, slots 0 to 2 are filled and 3 is returned.
        ''' </summary>
        Public Overrides Function GetValues(values() As Object) As Integer
            Dim iLen As Integer = Math.Min(values.Length, Me.curRow.Length)
            Array.Copy(Me.curRow, values, iLen)
            Return iLen
        End Function

        ''' <summary>
        ''' Both Nothing and DBNull.Value count as a null value.
        ''' </summary>
        Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
            Return Me.curRow(ordinal) Is Nothing OrElse Me.curRow(ordinal) Is DBNull.Value
        End Function

        ''' <summary>
        ''' There is only one result set, so no next result ever exists.
        ''' </summary>
        Public Overrides Function NextResult() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' With 2 rows, two calls return True as rowIdx moves from -1 to 0 to 1. A third call fails
        ''' the test 1 + 1 &lt; 2 and returns False, and curRow stays on the last row.
        ''' </summary>
        Public Overrides Function Read() As Boolean
            If Me.Data IsNot Nothing AndAlso Me.rowIdx + 1 < Me.Data.Rows.Count Then
                Me.rowIdx += 1
                Me.curRow = Me.Data.Rows(Me.rowIdx)
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides ReadOnly Property Depth As Integer = 0

        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                ' The null-conditionals lift the value to a nullable Integer, and
                ' GetValueOrDefault turns a missing result or a missing column array into 0.
                Return (Me.Data?.ColumnNames?.Length).GetValueOrDefault
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                ' When Data or Rows is Nothing, the comparison yields Nothing, which converts to
                ' False.
                Return Me.Data?.Rows?.Count > 0
            End Get
        End Property

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return Me.mbIsClosed
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return If(Me.Data?.RecordsAffected, 0)
            End Get
        End Property

        Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return Me.curRow(ordinal)
            End Get
        End Property

        Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return Me.curRow(Me.GetOrdinal(name))
            End Get
        End Property

        ''' <summary>
        ''' Builds one schema row per column using the usual schema column set. Only the column
        ''' name, the ordinal and the type name come from the result. Every other value is fixed:
        ''' each column is reported as nullable, every Is flag is False, the schema is "dbo", the
        ''' base table name is empty, and size, precision and scale are -1.
        ''' </summary>
        Public Overrides Function GetSchemaTable() As DataTable
            Dim tb As New DataTable

            tb.Columns.Add("AllowDBNull", GetType(Boolean))
            tb.Columns.Add("BaseCatalogName", GetType(String))
            tb.Columns.Add("BaseColumnName", GetType(String))
            tb.Columns.Add("BaseSchemaName", GetType(String))
            tb.Columns.Add("BaseServerName", GetType(String))
            tb.Columns.Add("BaseTableName", GetType(String))
            tb.Columns.Add("ColumnName", GetType(String))
            tb.Columns.Add("ColumnOrdinal", GetType(Integer))
            tb.Columns.Add("ColumnSize", GetType(Integer))
            tb.Columns.Add("DataTypeName", GetType(String))
            tb.Columns.Add("IsAliased", GetType(Boolean))
            tb.Columns.Add("IsAutoIncrement", GetType(Boolean))
            tb.Columns.Add("IsColumnSet", GetType(Boolean))
            tb.Columns.Add("IsExpression", GetType(Boolean))
            tb.Columns.Add("IsHidden", GetType(Boolean))
            tb.Columns.Add("IsIdentity", GetType(Boolean))
            tb.Columns.Add("IsKey", GetType(Boolean))
            tb.Columns.Add("IsLong", GetType(Boolean))
            tb.Columns.Add("IsReadOnly", GetType(Boolean))
            tb.Columns.Add("IsRowVersion", GetType(Boolean))
            tb.Columns.Add("IsUnique", GetType(Boolean))
            tb.Columns.Add("NonVersionedProviderType", GetType(String))
            tb.Columns.Add("NumericPrecision", GetType(Integer))
            tb.Columns.Add("NumericScale", GetType(Integer))
            tb.Columns.Add("ProviderSpecificDataType", GetType(String))
            tb.Columns.Add("ProviderType", GetType(String))
            tb.Columns.Add("UdtAssemblyQualifiedName", GetType(String))
            tb.Columns.Add("XmlSchemaCollectionDatabase", GetType(String))
            tb.Columns.Add("XmlSchemaCollectionName", GetType(String))
            tb.Columns.Add("XmlSchemaCollectionOwningSchema", GetType(String))

            Dim strTableName As String = ""

            ' Because the loop runs to FieldCount, a reader with no result yields a schema table
            ' with no rows.
            For i As Integer = 0 To Me.FieldCount - 1
                Dim strFldNm As String = Me.GetName(i)
                Dim IsAutoStartwert As Boolean = False
                Dim IsUnique As Boolean = False
                tb.Rows.Add(True, "", strFldNm, "dbo", "", strTableName, strFldNm, i, -1, Me.GetDataTypeName(i), False, False, False, False, False, IsAutoStartwert, IsUnique, False, False, False, False, "mimevel.live-remote-db", -1, -1, Me.GetDataTypeName(i), GetType(clMimevelLiveRemoteDbDataReader), Nothing, Nothing, Nothing, Nothing)
            Next

            Return tb
        End Function
    End Class
End Namespace

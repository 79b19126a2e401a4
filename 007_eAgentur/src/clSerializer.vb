' Converts objects to and from JSON, and converts a string-keyed dictionary to and from a flat XML
' form. A shared constructor builds one camel-case options object and registers nested converters
' that write map entries and row identifiers as plain strings and read them back through lookups.
' Every JSON method uses those options, so the string forms apply wherever these types appear.
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports garveLin.mdFieldmap
Imports mimevel.common.csharp

Public Class clSerializer

    ''' <summary>
    ''' Set once in the shared constructor, which runs before any shared method, so callers never
    ''' see it empty.
    ''' </summary>
    Private Shared ReadOnly mSerializerOptions As JsonSerializerOptions

    Shared Sub New()
        mSerializerOptions = New JsonSerializerOptions() With {
            .PropertyNamingPolicy = JsonNamingPolicy.CamelCase
        }

        ' Custom options
        mSerializerOptions.Converters.Add(New FieldMapEntryConverter)
        mSerializerOptions.Converters.Add(New TableMapEntryConverter)
        mSerializerOptions.Converters.Add(New RowIdentifierConverter)
        mSerializerOptions.Converters.Add(New mimevel.common.csharp.ObjectToInferredTypesConverter)
    End Sub

    Public Class FieldMapEntryConverter
        Inherits SystemTextJsonConverterVBAdapter(Of garveLin.mdFieldmap.FieldMap.Entry)

        Public Overrides Function ConvertRead(value As String) As FieldMap.Entry
            ' Reading hands the stored ID string to FieldMap, and writing emits FieldID, so a
            ' round trip depends on that lookup returning the matching entry.
            Return FieldMap(value)
        End Function

        Public Overrides Function ConvertWrite(value As FieldMap.Entry) As String
            Return value.FieldID
        End Function
    End Class

    Public Class TableMapEntryConverter
        Inherits SystemTextJsonConverterVBAdapter(Of garveLin.mdFieldmap.TableMap.Entry)

        Public Overrides Function ConvertRead(value As String) As TableMap.Entry
            ' Null or one-character text yields Nothing instead of a lookup.
            If value Is Nothing OrElse value.Length < 2 Then Return Nothing

            ' A "~" separates table ID from alias: "AB~x" becomes TableMap("AB") wrapped with
            ' alias "x", the same form ConvertWrite produces.
            If value.Contains("~"c) Then
                Dim mainID = value.Split("~"c)
                Return New TableMap.EntryWithAlias(TableMap(mainID(0)), mainID(1))
            Else
                Return TableMap(value)
            End If
        End Function

        Public Overrides Function ConvertWrite(value As TableMap.Entry) As String
            ' The alias subtype is tested first so the alias is written; otherwise it would read
            ' back as a plain entry.
            If TypeOf value Is TableMap.EntryWithAlias Then
                Dim v = CType(value, TableMap.EntryWithAlias)
                Return value.TableID & "~" & v.EntryAlias
            Else
                Return value.TableID
            End If
        End Function
    End Class


    Public Class RowIdentifierConverter
        Inherits SystemTextJsonConverterVBAdapter(Of clRowIdentifier)

        Public Overrides Function ConvertRead(value As String) As clRowIdentifier
            ' WebFullID and DeSerializeWebFullID form the round trip for row identifiers.
            Return clRowIdentifier.DeSerializeWebFullID(value)
        End Function

        Public Overrides Function ConvertWrite(value As clRowIdentifier) As String
            Return value.WebFullID
        End Function
    End Class

    Public Shared Function DeserializeJson(Of T)(json As String) As T
        ' Null, empty or the literal text "undefined" returns the default of T instead of reaching
        ' the parser.
        If String.IsNullOrEmpty(json) OrElse json = "undefined" Then Return Nothing
        Return JsonSerializer.Deserialize(Of T)(json, mSerializerOptions)
    End Function

    Public Shared Function DeserializeJson(type As Type, json As JsonDocument) As Object
        If json Is Nothing Then Return Nothing
        Return JsonSerializer.Deserialize(json, type, mSerializerOptions)
    End Function

    Public Shared Function SerializeJson(o As Object) As String
        Return JsonSerializer.Serialize(o, mSerializerOptions)
    End Function

    Public Shared Function SerializeJson(type As Type, o As Object) As String
        Return JsonSerializer.Serialize(o, type, mSerializerOptions)
    End Function

    Public Shared Function SerializeXml(dict As Dictionary(Of String, Object)) As String
        Dim xml = <xml/>
        ' Values become attribute text, so they read back as strings: an integer 5 returns as "5".
        xml.Add(From kvp In dict Select <item key=<%= kvp.Key %> value=<%= kvp.Value %>/>)
        Return xml.ToString()
    End Function

    Public Shared Function DeserializeDictionaryStringObjectXml(strXML As String) As Dictionary(Of String, Object)
        Dim dic As New Dictionary(Of String, Object)

        ' A parse failure or duplicate key is swallowed; entries added before it stay in the
        ' returned dictionary.
        Try
            Dim xmlDocument As New Xml.XmlDocument
            xmlDocument.LoadXml(strXML)

            For Each xe As Xml.XmlElement In xmlDocument.DocumentElement.ChildNodes
                dic.Add(xe.GetAttribute("key"), xe.GetAttribute("value"))
            Next
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try

        Return dic

    End Function

End Class

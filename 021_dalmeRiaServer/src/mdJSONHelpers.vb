' Supplies a Json.NET converter that turns JSON values into dates through MakeDate and writes
' dates back as yyyy-MM-dd strings.
Imports garveLin
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Public Module mdJSONHelpers

    Public Class DateStringConverter : Inherits JsonConverter
        Public Overrides Function CanConvert(objectType As Type) As Boolean
            ' Accepts every type, so it converts whatever member it is attached to.
            Return True
        End Function
        Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
            Return eAgentur.mdTypes.MakeDate(reader.Value, Nothing)
        End Function
        Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
            Dim dat As Date = eAgentur.mdTypes.MakeDate(value, Nothing)
            ' A result of Date.MinValue or earlier is written as an empty string instead of a
            ' date.
            If dat > Date.MinValue Then
                writer.WriteValue(dat.ToString("yyyy-MM-dd"))
            Else
                writer.WriteValue("")
            End If
        End Sub
    End Class


End Module

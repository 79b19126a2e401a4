using System;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace mimevel.common.csharp
{
    /// <summary>
    /// Reads values typed Object as the .NET type their JSON token implies: Boolean, Long or Double,
    /// Date for ISO date strings, String, else a JsonElement.
    /// </summary>
    public class ObjectToInferredTypesConverter : JsonConverter<object>
    {
        public override object Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
        {
            switch (reader.TokenType)
            {
                case JsonTokenType.True:
                    return true;
                case JsonTokenType.False:
                    return false;
                case JsonTokenType.Number:
                    return reader.TryGetInt64(out long l) ? (object)l : reader.GetDouble();
                case JsonTokenType.String:
                    return reader.TryGetDateTime(out DateTime d) ? (object)d : reader.GetString();
                default:
                    using (var document = JsonDocument.ParseValue(ref reader))
                        return document.RootElement.Clone();
            }
        }

        public override void Write(Utf8JsonWriter writer, object value, JsonSerializerOptions options)
        {
            if (value.GetType() == typeof(object))
            {
                writer.WriteStartObject();
                writer.WriteEndObject();
            }
            else
                JsonSerializer.Serialize(writer, value, value.GetType(), options);
        }
    }

    /// <summary>
    /// A converter that Visual Basic can write (it cannot take a Utf8JsonReader): the value is
    /// stored as a JSON string, and the subclass only maps it from and to text.
    /// </summary>
    public abstract class SystemTextJsonConverterVBAdapter<T> : JsonConverter<T>
    {
        public abstract T ConvertRead(string value);
        public abstract string ConvertWrite(T value);

        public override T Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
        {
            return reader.TokenType == JsonTokenType.Null ? default(T) : ConvertRead(reader.GetString());
        }

        public override void Write(Utf8JsonWriter writer, T value, JsonSerializerOptions options)
        {
            writer.WriteStringValue(ConvertWrite(value));
        }
    }
}

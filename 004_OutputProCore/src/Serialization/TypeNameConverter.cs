/*
 * Writes a Type to JSON as its short Name and reads it back by adding the "System." prefix, so
 * Int32 becomes System.Int32 again.
 */
using System;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace OutputPro.Core.Serialization
{
    public class TypeNameConverter : JsonConverter<Type>
    {
        public override Type Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
        {
            if (reader.TokenType == JsonTokenType.Null)
            {
                return null;
            }

            if (reader.TokenType == JsonTokenType.String)
            {
                var typeName = reader.GetString();
                // Type.GetType returns null for names it cannot resolve, so a type outside the
                // System namespace reads back as null.
                return Type.GetType($"System.{typeName}");
            }

            throw new JsonException("Invalid token for Type deserialization");
        }

        public override void Write(Utf8JsonWriter writer, Type value, JsonSerializerOptions options)
        {
            if (value == null)
            {
                writer.WriteNullValue();
                return;
            }

            writer.WriteStringValue(value.Name);
        }
    }
}

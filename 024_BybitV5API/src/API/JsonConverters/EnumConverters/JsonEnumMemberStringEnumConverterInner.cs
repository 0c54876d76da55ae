using System.Reflection;
using System.Runtime.Serialization;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace BybitV5API.API.JsonConverters.EnumConverters
{
    /// <summary>
    /// Converter for one enum type made by <see cref="JsonEnumMemberStringEnumConverter"/>: each member
    /// is written as its <see cref="EnumMemberAttribute"/> value (or its name), unless the write
    /// callback overrides it; reading accepts those texts (the read callback may override them),
    /// the member names in any case, and numbers. An empty or unknown text reads as the default value.
    /// </summary>
    public class JsonEnumMemberStringEnumConverterInner<T> : JsonConverter<T> where T : struct, Enum
    {
        private readonly Dictionary<ReadOnlyMemory<char>, T> readMap;
        private readonly Dictionary<T, string> writeMap;

        public JsonEnumMemberStringEnumConverterInner(TryOverrideName? customReadCallback, TryOverrideName? customWriteCallback)
        {
            readMap = new Dictionary<ReadOnlyMemory<char>, T>(CharMemoryComparer.Ordinal);
            writeMap = new Dictionary<T, string>();

            var type = typeof(T);

            foreach (var field in type.GetFields(BindingFlags.Public | BindingFlags.Static))
            {
                var value = (T)field.GetValue(null)!;
                var text = field.GetCustomAttribute<EnumMemberAttribute>()?.Value ?? field.Name;

                var readText = customReadCallback != null && customReadCallback(type, field.Name, out var readOverride)
                    ? readOverride.ToString()
                    : text;
                var writeText = customWriteCallback != null && customWriteCallback(type, field.Name, out var writeOverride)
                    ? writeOverride.ToString()
                    : text;

                readMap.TryAdd(readText.AsMemory(), value);
                writeMap.TryAdd(value, writeText);
            }
        }

        public override T Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
        {
            switch (reader.TokenType)
            {
                case JsonTokenType.Number:
                    return (T)Enum.ToObject(typeof(T), reader.GetInt64());

                case JsonTokenType.String:
                    var text = reader.GetString();

                    if (string.IsNullOrEmpty(text))
                        return default;

                    if (readMap.TryGetValue(text.AsMemory(), out var value))
                        return value;

                    if (Enum.TryParse<T>(text, true, out value))
                        return value;

                    return default;

                default:
                    throw new JsonException($"Unexpected token {reader.TokenType} for enum {typeof(T).Name}");
            }
        }

        public override void Write(Utf8JsonWriter writer, T value, JsonSerializerOptions options)
        {
            if (writeMap.TryGetValue(value, out var text))
                writer.WriteStringValue(text);
            else
                writer.WriteNumberValue(Convert.ToInt64(value));
        }
    }
}

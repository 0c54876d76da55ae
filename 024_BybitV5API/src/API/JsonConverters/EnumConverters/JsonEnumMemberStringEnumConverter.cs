using System.Runtime.Serialization;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace BybitV5API.API.JsonConverters.EnumConverters
{
    /// <summary>
    /// Json Enum converter, acts like <see cref="JsonStringEnumConverter"/>, but supports <see cref="EnumMemberAttribute"/> attributes
    /// </summary>
    public class JsonEnumMemberStringEnumConverter : JsonConverterFactory
    {
        /// <summary>
        /// Both callbacks are optional; the default constructor leaves them null.
        /// </summary>
        private readonly TryOverrideName? _customReadCallback;
        /// <summary>
        /// The callbacks are fixed at construction and passed to every inner converter this factory
        /// creates.
        /// </summary>
        private readonly TryOverrideName? _customWriteCallback;

        /// <summary>
        /// Default constructor
        /// </summary>
        public JsonEnumMemberStringEnumConverter() => _customWriteCallback = _customReadCallback = null;

        /// <summary>
        /// Constructor for derived classes
        /// </summary>
        /// <param name="customReadCallback">Custom enum read callback</param>
        /// <param name="customWriteCallback">Custom enum write callback</param>
        public JsonEnumMemberStringEnumConverter(TryOverrideName? customReadCallback, TryOverrideName? customWriteCallback) =>
            (_customReadCallback, _customWriteCallback) = (customReadCallback, customWriteCallback);

        /// <inheritdoc/>
        public override bool CanConvert(Type typeToConvert) => typeToConvert.IsEnum;

        /// <inheritdoc/>
        public override JsonConverter? CreateConverter(Type typeToConvert, JsonSerializerOptions options) =>
            (JsonConverter?)Activator.CreateInstance(typeof(JsonEnumMemberStringEnumConverterInner<>).MakeGenericType(typeToConvert), _customReadCallback, _customWriteCallback);
    }
}

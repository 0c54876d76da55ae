using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Bitmex.Api
{
	/// <summary>
	/// Wire values match the member names.
	/// </summary>
	[JsonConverter(typeof(StringEnumConverter))]
	public enum BitmexTickDirection
	{
		/// <summary>
		/// Last price was the same as the previous price and the previous price change was upwards, in other words the last change was an uptick.
		/// </summary>
		[EnumMember(Value = "ZeroPlusTick")]
		ZeroPlusTick,

		/// <summary>
		/// Last price was the same as the previous price and the previous price change was downwards, in other words the last change was a downtick.
		/// </summary>
		[EnumMember(Value = "ZeroMinusTick")]
		ZeroMinusTick,

		/// <summary>
		/// Last price was lower than the previous price, a downtick.
		/// </summary>
		[EnumMember(Value = "MinusTick")]
		MinusTick,

		/// <summary>
		/// Last price was higher than the previous price, an uptick.
		/// </summary>
		[EnumMember(Value = "PlusTick")]
		PlusTick
	}
}

using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Bitmex.Api
{
	/// <summary>
	/// Sent by their EnumMember names, for example IOC is sent as "ImmediateOrCancel".
	/// </summary>
	[JsonConverter(typeof(StringEnumConverter))]
	public enum BitmexTimeInForce
	{
		/// <summary>
		/// (good till EOD, or carry over GTX orders)
		/// </summary>
		[EnumMember(Value = "Day")]
		Day,

		/// <summary>
		/// (good till cancelled). DEFAULT
		/// </summary>
		[EnumMember(Value = "GoodTillCancel")]
		GTC,

		/// <summary>
		/// (at the end of the timeinterval, execute the deal (even partially) and cancel the rest; if nothing to execute, cancel the order)
		/// </summary>
		[EnumMember(Value = "ImmediateOrCancel")]
		IOC,

		/// <summary>
		/// (at the end of the timeinterval, execute the order (fully), if not possible, cancel the order)
		/// </summary>
		[EnumMember(Value = "FillOrKill")]
		FOK,

		/// <summary>
		/// (auction if available, otherwise canceled)
		/// </summary>
		[EnumMember(Value = "AtTheClose")]
		AtTheClose
	}
}

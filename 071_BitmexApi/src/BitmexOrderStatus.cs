using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Bitmex.Api
{
	/// <summary>
	/// Wire values match the member names.
	/// </summary>
	[JsonConverter(typeof(StringEnumConverter))]
	public enum BitmexOrderStatus
	{
		/// <summary>
		/// Open locally.
		/// </summary>
		[EnumMember(Value = "New")]
		New,

		/// <summary>
		/// Cancelled.
		/// </summary>
		[EnumMember(Value = "Canceled")]
		Canceled,

		/// <summary>
		/// Open and traded.
		/// </summary>
		[EnumMember(Value = "PartiallyFilled")]
		PartiallyFilled, // Open and traded (partially filled)

		/// <summary>
		/// Fully traded and no longer working.
		/// </summary>
		[EnumMember(Value = "Filled")]
		Filled,
	}
}

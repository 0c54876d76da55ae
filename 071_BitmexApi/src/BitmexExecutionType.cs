using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Bitmex.Api
{
	/// <summary>
	/// Wire values match the member names exactly.
	/// </summary>
	[JsonConverter(typeof(StringEnumConverter))]
	public enum BitmexExecutionType
	{
		/// <summary>
		/// There was a normal confirmation of a new order entry.
		/// </summary>
		[EnumMember(Value = "New")]
		New,

		/// <summary>
		/// The details of an order were modified.
		/// </summary>
		[EnumMember(Value = "Replaced")]
		Replaced,

		/// <summary>
		/// The canceled amount is the current open order quantity or residual balance.
		/// </summary>
		[EnumMember(Value = "Canceled")]
		Canceled,

		/// <summary>
		/// A trade has occurred, if the order is still open, the LeavesQty indicates the order quantity in the book that is still open.
		/// The ExecID is also returned, which is unique to the specific execution.
		/// </summary>
		[EnumMember(Value = "Trade")]
		Trade,

		/// <summary>
		/// Wire value is the same as the member name.
		/// </summary>
		[EnumMember(Value = "Restated")]
		Restated,

		/// <summary>
		/// A Funding event has occurred resulting in a change to either the wallet balance and/or a position's realized profit and loss value.
		/// </summary>
		[EnumMember(Value = "Funding")]
		Funding,

		/// <summary>
		/// An order's Stop Px was hit or it was activated by the system, such as a Pegged order whose price was hit.
		/// </summary>
		[EnumMember(Value = "TriggeredOrActivatedBySystem")]
		TriggeredOrActivatedBySystem
	}
}

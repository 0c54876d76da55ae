using Newtonsoft.Json;

namespace 넌
{
	/// <summary>
	/// Page of user trades; T selects the trade entity type.
	/// </summary>
	class UserTradesResponse<T>
	{
		/// <summary>
		/// Total number of records (including the offset)
		/// </summary>
		[JsonProperty("count")]
		public int Count
		{
			get { return count; }
			set { count = value; }
		}

		/// <summary>
		/// Null when the reply carries no trade_list field.
		/// </summary>
		[JsonProperty("trade_list")]
		public T[] TradesList
		{
			get { return tradesList; }
			set { tradesList = value; }
		}


		int count;
		T[] tradesList;
	}

}

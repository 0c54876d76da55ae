/*
 * Holds one historical trades reply for an exchange, contract and market over a trade-date range,
 * with each trade as a nested Trade row. Only trades is typed; the other arrays stay untyped
 * objects.
 */
using System;

namespace LorneRix;

internal class HistoricalTradesResponse
{
	public class Trade
	{
		public string marketID { get; set; }

		public DateTime tradeDate { get; set; }

		public DateTime time { get; set; }

		/// <summary>
		/// Price stays a string, unlike volume, which is a double.
		/// </summary>
		public string tradePrice { get; set; }

		public double volume { get; set; }

		public string aggressorSide { get; set; }
	}

	public string exchangeID { get; set; }

	public string contractID { get; set; }

	public string marketID { get; set; }

	public string requestStatusMessage { get; set; }

	public DateTime tradeDateStart { get; set; }

	public DateTime tradeDateEnd { get; set; }

	public Trade[] trades { get; set; }

	public object[] marketDefinitions { get; set; }

	public object[] modeChanges { get; set; }

	public object[] openInterests { get; set; }

	public object[] settlements { get; set; }

	public object[] vwaPs { get; set; }
}

using Newtonsoft.Json;

namespace 냶
{
	/// <summary>
	/// Balance entry for the margin account, adding borrowed amount, position valuations and
	/// liquidation price to the common fields.
	/// </summary>
	internal class MarginAccountBalance : 넌.AccountBalance
	{
		/// <summary>
		/// Amount lent in Margin transactions
		/// </summary>
		[JsonProperty("borrowed")]
		public double Borrowed
		{
			get { return borrowed; }
			set { borrowed = value; }
		}

		/// <summary>
		/// Total valuation of open positions in fiat currency
		/// </summary>
		[JsonProperty("position")]
		public double Position
		{
			get { return position; }
			set { position = value; }
		}

		/// <summary>
		/// Position valuation in USD
		/// </summary>
		[JsonProperty("positionHomeCurrency")]
		public double PositionHomeCurrency
		{
			get { return positionHomeCurrency; }
			set { positionHomeCurrency = value; }
		}

		/// <summary>
		/// Total valuation of open positions in bitcoin
		/// </summary>
		[JsonProperty("positionBtc")]
		public double PositionBTC
		{
			get { return positionBtc; }
			set { positionBtc = value; }
		}

		/// <summary>
		/// The current liquidation price.
		/// </summary>
		[JsonProperty("liquidation_price")]
		public double LiquidationPrice
		{
			get { return liquidationPrice; }
			set { liquidationPrice = value; }
		}



		/// <summary>
		/// Shows only currency and total balance, the same text as the base class.
		/// </summary>
		public override string ToString()
		{
			return Currency + ": " + Balance.ToString();
		}


		double borrowed;
		double position;
		double positionHomeCurrency;
		double positionBtc;
		double liquidationPrice;
	}
}

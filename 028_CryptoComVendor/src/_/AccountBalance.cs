/*
 * Holds one currency's balance entry as Newtonsoft.Json fills it from the JSON keys currency,
 * balance, available, order and stake. Each property just reads and writes its private field.
 */
using Newtonsoft.Json;

namespace 넌
{
	class AccountBalance
	{
		/// <summary>
		/// e.g. "USD"
		/// </summary>
		[JsonProperty("currency")]
		public string Currency
		{
			get { return currency; }
			set { currency = value; }
		}

		/// <summary>
		/// e.g. 50017.62
		/// </summary>
		[JsonProperty("balance")]
		public double Balance
		{
			get { return balance; }
			set { balance = value; }
		}

		/// <summary>
		/// e.g. 50017.62
		/// </summary>
		[JsonProperty("available")]
		public double Available
		{
			get { return available; }
			set { available = value; }
		}
		
		/// <summary>
		/// e.g. 0.0
		/// </summary>
		[JsonProperty("order")]
		public double ReservedBalance
		{
			get { return reservedBalance; }
			set { reservedBalance = value; }
		}

		/// <summary>
		/// e.g. 0.0
		/// </summary>
		[JsonProperty("stake")]
		public double Stake
		{
			get { return stake; }
			set { stake = value; }
		}



		/// <summary>
		/// Shows only the currency and the total balance, e.g. Currency "USD" with Balance 50017.62
		/// gives "USD: 50017.62", with the number formatted for the current culture.
		/// </summary>
		public override string ToString()
		{
			return Currency + ": " + Balance.ToString();
		}



		string currency; //"currency": "USD",
		double balance; //"balance": 50017.62,
		double available; //"available": 50017.62,
		double reservedBalance; //"order": 0.0,
		double stake; //"stake": 0.0
	}
}

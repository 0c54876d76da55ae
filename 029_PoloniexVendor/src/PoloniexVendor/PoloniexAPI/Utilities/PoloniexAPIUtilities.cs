using System.Collections.Generic;

using PoloniexVendor.PoloniexAPI.Models;
using TradingPlatform.BusinessLayer;

namespace PoloniexVendor.PoloniexAPI.Utilities
{
	public class PoloniexAPIUtilities
	{
		/// <summary>
		/// Poloniex HTTPS endpoint
		/// </summary>
		public const string POLONIEX_URL = "https://poloniex.com/";

		/// <summary>
		/// The text returned by the socket client when response is Forbidden (403).
		/// </summary>
		public const string SOCKET_ERROR_403 = "HTTP/1.1 403 Forbidden";

		/// <summary>
		/// The delimiter used for the poloniex pairs.
		/// </summary>
		private const char CURRENCY_PAIRS_DELIMITER = '_';

		/// <summary>
		/// Determines whether to log the messages to the <see cref="Core.Loggers"/>.
		/// </summary>
		private readonly static bool _logMessages = false;

		#region Methods

		/// <summary>
		/// Gate for diagnostic output; with _logMessages false it returns at once and logs nothing.
		/// </summary>
		public static void LogMessage(string format, params object[] args)
		{
			if (!_logMessages)
				return;
		}

		/// <summary>
		/// Fills in the symbol and currency names of the tickers.
		/// </summary>
		/// <param name="response">Data to process</param>
		public static Dictionary<string, PoloniexTicker> ProcessTickersResponse(Dictionary<string, PoloniexTicker> response)
		{
			// Changes the tickers in place and returns the same dictionary.
			foreach (var ticker in response)
			{
				var value = ticker.Value;
				value.PoloniexSymbol = ticker.Key;

				// Keys are "QUOTE_BASE", e.g. "BTC_ETH" gives quoting BTC and base ETH.
				var symbol = value.PoloniexSymbol.Split(CURRENCY_PAIRS_DELIMITER);
				// Keys without exactly one delimiter keep only PoloniexSymbol and get no currency
				// names or platform symbol.
				if (symbol.Length == 2)
				{
					value.BaseCurrencyName = symbol[1];
					value.QuotingCurrencyName = symbol[0];

					value.PlatformSymbol = TickersHelper.GetSymbol(value.PoloniexSymbol);
				}
			}
			return response;
		}

		#endregion Methods
	}
}

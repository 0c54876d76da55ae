/*
 * Groups string helpers for order handling.
 */
namespace BinanceAPI.Extensions
{
	public static class StringExtensions
	{
		/// <summary>
		/// The comparison is exact and case-sensitive, so "stop_market" gives false.
		/// </summary>
		public static bool IsConditionalOrder(this string orderType)
		{
			return orderType == "STOP_MARKET" 
				|| orderType == "TAKE_PROFIT_MARKET" 
				|| orderType == "STOP" 
				|| orderType == "TAKE_PROFIT" 
				|| orderType == "TRAILING_STOP_MARKET";
		}
	}
}

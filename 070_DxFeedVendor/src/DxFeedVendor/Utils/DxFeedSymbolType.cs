/*
 * Names thirteen instrument kinds as string constants, from BOND to SPREAD, each value spelled the
 * same as its constant.
 */
namespace DxFeedVendor.Utils;

/// <summary>
/// Holds only consts, which are static, so they are read as DxFeedSymbolType.STOCK without an
/// instance.
/// </summary>
class DxFeedSymbolType
{
	internal const string BOND = "BOND";
	internal const string CURRENCY = "CURRENCY";
	internal const string ETF = "ETF";
	internal const string FOREX = "FOREX";
	internal const string FUTURE = "FUTURE";
	internal const string INDEX = "INDEX";
	internal const string MONEY_MARKET_FUND = "MONEY_MARKET_FUND";
	internal const string MUTUAL_FUND = "MUTUAL_FUND";
	internal const string OPTION = "OPTION";
	internal const string OTHER = "OTHER";
	internal const string PRODUCT = "PRODUCT";
	internal const string STOCK = "STOCK";
	internal const string SPREAD = "SPREAD";
}

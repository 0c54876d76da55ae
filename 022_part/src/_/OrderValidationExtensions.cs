/*
 * Checks Binance order requests and returns Valid or NotValid with a message, covering the USDT
 * quantity, stop-loss and take-profit use, and the custom id format.
 */
using System.Text.RegularExpressions;
using TradingPlatform.BusinessLayer;

namespace 낙;

internal static class OrderValidationExtensions
{
	public static ValidateResult ValidateQuantityInUsdt(this OrderType orderType, OrderRequestParameters order)
	{
		SettingItem itemByName = order.AdditionalParameters.GetItemByName("1");
		if (itemByName != null)
		{
			double quantityInUsdt = (double)itemByName.Value;
			// Equality also fails: 10 USDT against a quantity of 10 is rejected.
			if (quantityInUsdt >= order.Quantity)
			{
				return ValidateResult.NotValid("Quantity in USDT can't be grater than Quantity");
			}
			// Zero passes with any time in force; any other value requires IOC.
			if (quantityInUsdt != 0.0 && order.TimeInForce != TimeInForce.IOC)
			{
				return ValidateResult.NotValid("Not Supported TimeInForce for Quantity in USDT!");
			}
		}
		return ValidateResult.Valid;
	}

	public static ValidateResult ValidateStopLossTakeProfit(this OrderType orderType, OrderRequestParameters order)
	{
		if (order.StopLoss == null && order.TakeProfit == null)
		{
			return ValidateResult.Valid;
		}
		// Only order type id "2" may carry stop-loss or take-profit.
		if (!(order.OrderTypeId == "2"))
		{
			return ValidateResult.NotValid("Take profit and stop-loss can only be sent in Limit order.");
		}
		return ValidateResult.Valid;
	}

	public static ValidateResult ValidateCustomId(this OrderType orderType, OrderRequestParameters order, string pattern, char[] allowedChars)
	{
		string text = order.AdditionalParameters.GetCustomId();
		if (string.IsNullOrEmpty(text))
		{
			return ValidateResult.Valid;
		}
		// Regex.Match succeeds on a match anywhere in the text, so full-string and length limits
		// depend on the pattern itself.
		if (Regex.Match(text, pattern).Success)
		{
			return ValidateResult.Valid;
		}
		return ValidateResult.NotValid("The value must conform to the following rule: " + string.Join(", ", allowedChars) + " and under 36 symbols.");
	}
}

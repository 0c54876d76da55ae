/*
 * Publishes one option Greek chosen at construction. GetValue first gets implied volatility from
 * priceModel using the default OptionPriceType, then passes it to the matching Greek function. It
 * returns NaN when the symbol is null, the model disallows calculation, or the Greek type has no
 * case.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Options;
using TradingPlatform.RTD.Protocol;

namespace TradingPlatform.RTD.Server;

internal sealed class GreekDataTopic : OptionDataTopic
{
	private GreekType greekType;

	public GreekDataTopic(int topicId, Action<RtdMessageDataBase> messageSender, string symbolName, string connectionName, GreekType greekType)
		: base(topicId, messageSender, symbolName, connectionName)
	{
		this.greekType = greekType;
	}

	protected override double GetValue()
	{
		if (symbol != null && priceModel.IsCalculationAllowed(symbol, default(OptionPriceType)))
		{
			double d = priceModel.IV(symbol, default(OptionPriceType), 0d, 0d);
			return greekType switch
			{
				GreekType.IV => d, 
				GreekType.Delta => priceModel.Delta(symbol, d, 0d, 0d), 
				GreekType.Gamma => priceModel.Gamma(symbol, d, 0d, 0d), 
				GreekType.Theta => priceModel.Theta(symbol, d, 0d, 0d), 
				GreekType.Vega => priceModel.Vega(symbol, d, 0d, 0d), 
				GreekType.Rho => priceModel.Rho(symbol, d, 0d, 0d), 
				_ => double.NaN, 
			};
		}
		return double.NaN;
	}
}

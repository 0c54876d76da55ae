/*
 * Computes a price band around an underlier from historical volatility scaled to the days left
 * until its expiration, and returns the band as a Range.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart.LineStudies.Options;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class DeviationCalculator
{
	private const int DaysInYear = 365;

	public Range GetCustomRange(HistoricalVolatilityPriceType hvPriceType, double multiplier, double hvCurrentPercents, Symbol underlier)
	{
		if (underlier == null)
		{
			return null;
		}
		double underlyingProcessedForHV = GetUnderlyingProcessedForHV(hvPriceType, underlier);
		return CalculateRange(underlyingProcessedForHV, multiplier, hvCurrentPercents, underlier);
	}

	private double GetUnderlyingProcessedForHV(HistoricalVolatilityPriceType priceType, Symbol symbol)
	{
		// Unlisted price types give 0, which makes both bounds 0. The four-price average uses Last
		// as the close.
		return priceType switch
		{
			HistoricalVolatilityPriceType.Last => symbol.Last, 
			HistoricalVolatilityPriceType.BID_Plus_ASK_DivBy_2 => (symbol.Ask + symbol.Bid) / 2.0, 
			HistoricalVolatilityPriceType.OHL_DivBy_3 => (symbol.Open + symbol.High + symbol.Low) / 3.0, 
			HistoricalVolatilityPriceType.OHLC_DivBy_4 => (symbol.Open + symbol.High + symbol.Low + symbol.Last) / 4.0, 
			_ => 0.0, 
		};
	}

	private Range CalculateRange(double price, double multiplier, double hvPercents, Symbol symbol)
	{
		Range range = new Range();
		range.SetRange(CalculateBound(price, large: false, hvPercents, symbol, multiplier), CalculateBound(price, large: true, hvPercents, symbol, multiplier));
		return range;
	}

	private double CalculateBound(double price, bool large, double hvPercents, Symbol symbol, double multiplier = 1.0)
	{
		double num = hvPercents / 100.0;
		// Only whole days count, truncated; an expired or same-day symbol returns 0 for both
		// bounds.
		int num2 = (symbol.ExpirationDate - Core.Instance.TimeUtils.DateTimeUtcNow).Days;
		if (num2 <= 0)
		{
			return 0.0;
		}
		// Example: 30% volatility, 100 days and multiplier 1 give 0.30 / sqrt(365) * sqrt(100) ≈
		// 0.157, so price 100 yields 84.30 and 115.70; multiplier 2 yields 68.59 and 131.41.
		double num3 = multiplier * (num / System.Math.Sqrt(DaysInYear) * System.Math.Sqrt(num2));
		return price * (1.0 + (large ? num3 : (0.0 - num3)));
	}
}

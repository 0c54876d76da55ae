/*
 * Holds one- and two-multiplier volatility bands for an underlier, computed by DeviationCalculator
 * from a default volatility of 30 percent, plus pens and brushes for drawing them. UpdateRange
 * refreshes the four bounds.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart.LineStudies.Options;
using TradingPlatform.PresentationLayer.Controls;
using static TradingPlatform.PresentationLayer.Plugins.Resources;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class EvnorixChartAnalyzerDeviationScaleRenderer : ChartBaseRenderer
{
	private Font labelFont;

	private double low1 = 0.0;

	private double high1 = 0.0;

	private double low2 = 0.0;

	private double high2 = 0.0;

	private HistoricalVolatilityPriceType HistoricalVolatilityPriceType;

	private Pen bluePen = new Pen(Color.Empty);

	private Pen pinkPen = new Pen(Color.Empty);

	private SolidBrush blueBrush = new SolidBrush(Color.Empty);

	private SolidBrush pinkBrush = new SolidBrush(Color.Empty);

	private DeviationCalculator deviationCalculator = new DeviationCalculator();

	private ColoringMethod HVColoringMethodFromLineStudy = ColoringMethod.HistoricalVolatility;

	/// <summary>
	/// Volatility in percent passed to DeviationCalculator; 30 means 0.30.
	/// </summary>
	private double HVCurrentPercentsFromLineStudy = 30.0;

	public EvnorixChartAnalyzerDeviationScaleRenderer()
	{
		// Both pens get alpha 76 of 255, roughly 30% opacity, and a width of 17 pixels.
		bluePen.Color = Color.FromArgb(76, 65, 255, 151);
		pinkPen.Color = Color.FromArgb(76, 0, 237, 255);
		bluePen.Width = (pinkPen.Width = 17f);
		labelFont = Fonts.Regular12F;
		ThemeChanged(applyToTable: false);
	}

	public override void ThemeChanged(bool applyToTable)
	{
		blueBrush.Color = (pinkBrush.Color = Color.FromArgb(255, 255, 255));
	}

	public void UpdateRange(Symbol underlier)
	{
		// Multipliers 1 and 2 give the inner and outer bands. With a null underlier both calls
		// return null and the previous bounds stay.
		Range customRange = deviationCalculator.GetCustomRange(HistoricalVolatilityPriceType, 1.0, HVCurrentPercentsFromLineStudy, underlier);
		Range customRange2 = deviationCalculator.GetCustomRange(HistoricalVolatilityPriceType, 2.0, HVCurrentPercentsFromLineStudy, underlier);
		if (customRange != null && customRange2 != null)
		{
			low1 = ProcessNaN(customRange.Left);
			high1 = ProcessNaN(customRange.Right);
			low2 = ProcessNaN(customRange2.Left);
			high2 = ProcessNaN(customRange2.Right);
		}
	}

	/// <summary>
	/// NaN becomes defaultValue, which is 0 unless given.
	/// </summary>
	public static double ProcessNaN(double value, double defaultValue = 0.0)
	{
		if (double.IsNaN(value))
		{
			return defaultValue;
		}
		return value;
	}

	private bool IsCorrectData
	{
		get
		{
			// False only when all four bounds are 0, as after a calculation for an expired symbol.
			if (low1 == 0.0 && high1 == 0.0 && low2 == 0.0)
			{
				return high2 != 0.0;
			}
			return true;
		}
	}

	private float CorrectXtoRange(float x, Rectangle rect)
	{
		// Clamps x to the rectangle's horizontal span, Right included: with X 10 and width 100,
		// the value 150 becomes 110.
		if (x < (float)rect.X)
		{
			return rect.X;
		}
		if (x > (float)rect.Right)
		{
			return rect.Right;
		}
		return x;
	}

	public override void Draw(System.Drawing.Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
	{
	}
}

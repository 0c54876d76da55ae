/*
 * Balance-change line renderer whose value range comes from ChartScaler when one is set, and
 * otherwise from a scan of one series line.
 */
using System;
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class EvnorixDiagramBalanceChangeRenderer : SeriesChartBalanceChangeRenderer
{
	public EvnorixDiagramBalanceChangeRenderer(int line)
		: base(line)
	{
	}

	public override bool FindMinMax(out double min, out double max, ChartWindow window)
	{
		if (ChartScaler != null)
		{
			return ChartScaler.FindMinMax(out min, out max, window);
		}
		// Starting at 0 keeps zero inside the range: values 3 and 5 give min 0 and max 5.
		min = 0.0;
		max = 0.0;
		if (Series == null || base.Series.Count == 0 || base.Series.Length == 0)
		{
			return false;
		}
		int count = base.Series.Count;
		for (int i = 0; i < count; i++)
		{
			double value = base.Series.GetValue(i, lineNumber);
			min = System.Math.Min(min, value);
			max = System.Math.Max(max, value);
		}
		return true;
	}

	protected override System.Drawing.PointF[] GetPoints(ChartWindow window)
	{
		// A null series gives an empty array rather than null.
		if (base.Series == null)
		{
			return new System.Drawing.PointF[0];
		}
		System.Drawing.PointF[] array = new System.Drawing.PointF[base.Series.Count];
		for (int i = 0; i < base.Series.Count; i++)
		{
			array[i] = GetPoint(i, window);
		}
		return array;
	}
}

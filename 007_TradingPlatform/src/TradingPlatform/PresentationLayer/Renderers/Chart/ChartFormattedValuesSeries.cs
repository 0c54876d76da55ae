/*
 * A numeric series that formats its own values, because the constructor installs the series itself
 * as Formatter in place of the default one. EvnorixChartFormattedValuesSeriesItem holds one string
 * per data point, and FormatValue uses the numeric value as an index into that list.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	public class ChartFormattedValuesSeries : ChartNumericSeries, IChartValueFormatter
	{
		public ChartFormattedValuesSeries()
		{
			Formatter = this;
		}
		public string FormatLegend(int level, double value)
		{
			// The legend is the item's name, and value is ignored.
			return Series[level].Name;
		}
		public virtual string FormatValue(int level, double value)
		{
			if (Series[level] is EvnorixChartFormattedValuesSeriesItem)
			{
				// The value is truncated to an int, so 2.7 reads StrData[2]. It must be a valid
				// index into StrData.
				return (Series[level] as EvnorixChartFormattedValuesSeriesItem).StrData[(int)value];
			}
			return value.ToString();
		}
	}
	
	public class EvnorixChartFormattedValuesSeriesItem : ChartDataSerie
	{
		public List<string> StrData;
		public EvnorixChartFormattedValuesSeriesItem()
		{
			StrData = new List<string>();
		}
		public override void UpdateDataFromSerie(ChartDataSerie serie)
		{
			base.UpdateDataFromSerie(serie);
			EvnorixChartFormattedValuesSeriesItem evnorixChartFormattedValuesSeriesItem = serie as EvnorixChartFormattedValuesSeriesItem;
			if (evnorixChartFormattedValuesSeriesItem != null)
			{
				// Appends only the strings past this item's current count, in the same way the
				// base class appends data.
				StrData.AddRange(evnorixChartFormattedValuesSeriesItem.StrData.GetRange(StrData.Count, evnorixChartFormattedValuesSeriesItem.StrData.Count - StrData.Count));
			}
		}
	}
}

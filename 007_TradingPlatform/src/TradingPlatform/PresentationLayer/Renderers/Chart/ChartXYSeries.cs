/*
 * An XY series kept as a list of EvnorixXYSeriesData points with two levels, where level 0 reads x
 * and level 1 reads y. It acts as its own formatter, printing values with ToString, and every
 * level shares one color. FindXYDataByValue finds the point that covers a given x.
 * EvnorixXYSeriesModifyableData adds a tag and two editing flags to a point.
 */
using System.Collections.Generic;
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	public class EvnorixChartXYSeries : ChartBaseSeries, IChartLegendSeries, IChartLegend, ISeries, IChartValueFormatter
	{
		public List<EvnorixXYSeriesData> data;
		public string text;
		public Color color;
		public EvnorixChartXYSeries()
		{
			text = string.Empty;
			color = Color.Pink;
			data = new List<EvnorixXYSeriesData>();
		}
		public override double GetValue(int index, int level)
		{
			// An out-of-range index or level gives 0 instead of throwing.
			if (index >= Count || index < 0 || level >= Length || level < 0)
			{
				return 0d;
			}
			if (level == 0)
			{
				return data[index].x;
			}
			return data[index].y;
		}
		
		public override int Count
		{
			get
			{
				return data.Count;
			}
		}
		public override int Length
		{
			get
			{
				return 2;
			}
		}
		public override void Dispose()
		{
			base.Dispose();
			data = null;
		}
		public Color GetColor(int level)
		{
			return color;
		}
		public IChartValueFormatter Formatter
		{
			get
			{
				return this;
			}
		}
		public string FormatLegend(int level, double value)
		{
			return value.ToString();
		}
		public virtual string FormatValue(int level, double value)
		{
			return value.ToString();
		}
		
		/// <summary>
		/// Returns the last point whose x is strictly below value. The result is null when there
		/// are no points, when value is below the first x, or when value lies more than one final
		/// spacing past the last x. With x values 1, 2 and 3, value 4 gives the point at 3 (the
		/// limit is 3 + 1 = 4), 4.5 gives null, and 1 gives null because no x is below it.
		/// </summary>
		public EvnorixXYSeriesData FindXYDataByValue(double value)
		{
			if (data.Count == 0 || value < data[0].x)
			{
				return null;
			}
			if ((Count > 1) && (value > (data[Count - 1].x + (data[Count - 1].x - data[Count - 2].x))))
			{
				return null;
			}
			EvnorixXYSeriesData result = null;
			// The loop stops at the first x not below value, so points must be in ascending x
			// order for the result to hold.
			for (int i = 0; (i < data.Count) && (data[i].x < value); i++)
			{
				result = data[i];
			}
			return result;
		}
	}
	
	public class EvnorixXYSeriesData
	{
		public double x;
		public double y;
		public string xStr;
		public string yStr;
		
		public EvnorixXYSeriesData(double x, double y)
		{
			this.x = x;
			this.y = y;
		}
		public EvnorixXYSeriesData(double x, string xStr, double y, string yStr) : this(x, y)
		{
			this.xStr = xStr;
			this.yStr = yStr;
		}
	}

	public class EvnorixXYSeriesModifyableData : EvnorixXYSeriesData
	{
		private object tag;
		private bool allowModifying;
		private bool isModifyingNow;
		public object Tag
		{
			get
			{
				return tag;
			}
			set
			{
				tag = value;
			}
		}
		public bool AllowModifying
		{
			get
			{
				return allowModifying;
			}
			set
			{
				allowModifying = value;
			}
		}
		public bool IsModifyingNow
		{
			get
			{
				return isModifyingNow;
			}
			set
			{
				isModifyingNow = value;
			}
		}
		public EvnorixXYSeriesModifyableData(double x, double y) : base(x, y)
		{
		}
	}
}

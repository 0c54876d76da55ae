/*
 * A multi-level numeric series. ChartNumericSeries holds a list of ChartDataSerie, one per level,
 * and each is a named, colored list of doubles. Count comes only from the first level's data,
 * Length is the number of levels, and GetValue reads series[level][index].
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	public class ChartDataSerie
	{
		protected string name;
		private Color color;
		protected List<double> data;
		public string Name
		{
			get
			{
				return name;
			}
			set
			{
				name = value;
			}
		}
		public Color Color
		{
			get
			{
				return color;
			}
			set
			{
				color = value;
			}
		}
		public List<double> Data
		{
			get
			{
				return data;
			}
		}
		public double this[int index]
		{
			get
			{
				return data[index];
			}
			set
			{
				data[index] = value;
			}
		}
		public ChartDataSerie()
		{
			// The default name comes from g.qf.냐(), the list starts empty and Color keeps its
			// default.
			name = g.qf.냐();
			data = new List<double>();
		}
		
		public ChartDataSerie(string name, double value)
		{
			this.name = name;
			// The color is derived from this instance's hash code times two constants, and
			// Color.FromArgb takes the product's top byte as alpha, so the color and its opacity
			// can differ between instances.
			color = Color.FromArgb(123413124 * GetHashCode() * 75100);
			data = new List<double>();
			data.Add(value);
		}
		
		public ChartDataSerie(string name, Color color)
		{
			this.name = name;
			this.color = color;
			data = new List<double>();
		}
		
		public ChartDataSerie(string name, Color color, IEnumerable<double> values) : this(name, color)
		{
			data.AddRange(values);
		}
		
		public virtual void UpdateDataFromSerie(ChartDataSerie serie)
		{
			// Appends only the items of serie beyond this one's current length. With 3 items here
			// and 5 there, items 3 and 4 are copied. If serie is shorter, GetRange gets a negative
			// count and throws ArgumentOutOfRangeException.
			Data.AddRange(serie.Data.GetRange(Data.Count, serie.Data.Count - Data.Count));
		}
	}
	
	public class ChartNumericSeries : ChartBaseSeries, IChartLegendSeries, IChartLegend, ISeries
	{
		private List<ChartDataSerie> series;
		protected IChartValueFormatter formatter;
		public List<ChartDataSerie> Series
		{
			get
			{
				return series;
			}
		}
		public ChartDataSerie this[int level]
		{
			get
			{
				return series[level];
			}
			set
			{
				series[level] = value;
			}
		}
		public IChartValueFormatter Formatter
		{
			get
			{
				return formatter;
			}
			set
			{
				formatter = value;
			}
		}
		public ChartNumericSeries()
		{
			// Capacity 1 only presizes the list. It starts with no levels, so Count is 0 until one
			// is added.
			series = new List<ChartDataSerie>(1);
			formatter = new ChartValueFormatterDefault();
		}
		/// <summary>
		/// Drops all levels and the formatter. Afterwards Count is 0 and Formatter returns null.
		/// </summary>
		public override void Dispose()
		{
			series.Clear();
			formatter = null;
		}
		public override int Count
		{
			get
			{
				if (series.Count != 0)
				{
					return series[0].Data.Count;
				}
				return 0;
			}
		}
		public override int Length
		{
			get
			{
				return series.Count;
			}
		}
		public override double GetValue(int index, int level)
		{
			return series[level][index];
		}
		
		public virtual Color GetColor(int level)
		{
			return series[level].Color;
		}

		public virtual string GetName(int level)
		{
			return Series[level].Name;
		}
	}
}

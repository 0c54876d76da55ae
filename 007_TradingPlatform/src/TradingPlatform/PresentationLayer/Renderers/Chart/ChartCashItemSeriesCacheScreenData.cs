/*
 * Plain data holders for drawing a cash item series on a chart. ChartCashItemSeriesDataBlock pairs
 * an index with a time and a hole flag. ChartCashItemSeriesCacheScreenData carries one bar's
 * prices, volumes, calendar parts, separator flags and optional cluster, profile and volume
 * analysis data. ChartCashItemSeriesCacheScreenDataStorage is a list of those bars plus the price
 * range and separator switches for the whole set. ChartCashItemSeriesSettings reads display
 * options from a ChartMvcModel and picks the value converter from DataType.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using 너;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	public class ChartCashItemSeriesDataBlock
	{
		/// <summary>
		/// The -1 default never survives, since the only constructor assigns LeftIndex.
		/// </summary>
		public int LeftIndex = -1;
		public long LeftTime;
		/// <summary>
		/// Never set here, so a new block starts with false.
		/// </summary>
		public bool IsHole;
		
		public ChartCashItemSeriesDataBlock(int index, long time)
		{
			LeftIndex = index;
			LeftTime = time;
		}
	}

	public partial class ChartCashItemSeriesCacheScreenData
	{
		private IHistoryItem historyItem;
		private IndicatorBarAppearance barAppearance;
		public long Time;
		public long TimeRight;
		public long BarLeftBorderTicks;
		public double Open;
		public double High;
		public double Low;
		public double Close;
		public double Volume;
		private double quoteAssetVolume;
		public double BuyVolume;
		public double SellVolume;
		public DateTime DateTime;
		public DateTime DateTimeUTC;
		public int Day;
		public int Hour;
		public int Minute;
		public int Week;
		public int Month;
		public int Year;
		public string SessionName;
		public bool Hole;
		public bool isDayHigh;
		public bool isDayLow;
		public DateSeparatorType DateSeparatorType;
		public bool IsWeekSeparator;
		public bool IsSessionSeparator;
		/// <summary>
		/// Starts true, so a bar counts as main session unless other code clears it.
		/// </summary>
		public bool IsMainSession = true;
		public int BaseIntervalIndex;
		public IList<ClusterData> clusterData;
		public ProfileData profileData;
		public VolumeAnalysisData volumeAnalysisData;
		public IHistoryItem HistoryItem
		{
			get
			{
				return historyItem;
			}
			set
			{
				historyItem = value;
			}
		}
		public IndicatorBarAppearance BarAppearance
		{
			get
			{
				return barAppearance;
			}
			set
			{
				barAppearance = value;
			}
		}
		public double QuoteAssetVolume
		{
			get
			{
				return quoteAssetVolume;
			}
			internal set
			{
				quoteAssetVolume = value;
			}
		}
		/// <summary>
		/// Reachable only from within this assembly.
		/// </summary>
		internal 너.너넀 extraData;
		public override string ToString()
		{
			// Joins DateTime, the string returned by g.qf.낭냍() and the Hole flag in their default
			// string forms.
			return $"{DateTime}{g.qf.낭냍()}{Hole}";
		}
		
		public class ClusterData
		{
			public readonly Dictionary<double, double> Values;
			public readonly Dictionary<double, string> StrValues;
			public readonly HashSet<double> MaxList;
			public readonly double MinValue;
			public readonly double MaxValue;
			public readonly bool IsFiltered;
			/// <summary>
			/// These three links start null and are set after construction, unlike the readonly
			/// fields fixed by the constructor.
			/// </summary>
			public ClusterData ClusterDelta;
			public ClusterData ClusterVolume;
			public ClusterData ClusterTrades;
			/// <summary>
			/// Keeps the given dictionaries and set as references without copying them, so later
			/// changes made through the caller's references show through here.
			/// </summary>
			public ClusterData(Dictionary<double, double> values, Dictionary<double, string> strValues, HashSet<double> maxList, double minValue, double maxValue, bool isFiltered)
			{
				Values = values;
				StrValues = strValues;
				MaxList = maxList;
				MinValue = minValue;
				MaxValue = maxValue;
				IsFiltered = isFiltered;
			}
		}
		
		public class ProfileData
		{
			public Dictionary<double, string> profile;
			public double maxPrice;
			public double va1;
			public double va2;
			public List<double> singles;
			public object colors;
		}
	}

	public class ChartCashItemSeriesCacheScreenDataStorage : List<ChartCashItemSeriesCacheScreenData>
	{
		public double MinLow;
		public double MaxHigh;
		public bool AllowDisplayMinSeparators;
		public bool AllowDisplayHourSeparators;
		public bool AllowDisplayDaySeparators;
		public bool AllowDisplayWeekSeparators;
		public bool AllowDisplayMonthSeparators;
		public bool AllowDisplayYearSeparators;
		public bool AllowDisplaySessionSeparators;
		public ChartCashItemSeriesCacheScreenDataStorage()
		{
			// Starts at the opposite extremes so that a min or max comparison against the first
			// real bar replaces them. With no bars they keep these values.
			MinLow = double.MaxValue;
			MaxHigh = double.MinValue;
		}
	}

	public class ChartCashItemSeriesSettings
	{
		public bool showVolume;
		private bool allowVolumeAnalysisForcedAggregationLevel;
		public ChartCashItemSeriesDataType DataType;
		public ChartCashItemSeriesDataTypeBasisType BasisType;
		public ChartSeriesRelativeDataConverter relativeDataConverter;
		public ChartSeriesLogDataConverter logDataConverter;
		private readonly ChartMvcModel model;
		public bool AllowVolumeAnalysisForcedAggregationLevel
		{
			get
			{
				return allowVolumeAnalysisForcedAggregationLevel;
			}
			set
			{
				allowVolumeAnalysisForcedAggregationLevel = value;
			}
		}
		public ChartCashItemSeriesSettings(ChartMvcModel model)
		{
			this.model = model;
			
			// Both converters are built once here, and ActiveConverter hands out these same
			// instances for the life of the settings.
			relativeDataConverter = new ChartSeriesRelativeDataConverter { BasisValue = 1.0 };
			logDataConverter = new ChartSeriesLogDataConverter();
		}
		public virtual bool ShowEmptyBars
		{
			get
			{
				// True only when the model shows zeroes and the current aggregation's name differs
				// from the string g.qf.낒냈() returns.
				return model.ShowZeroes && model.Aggregation.Name != g.qf.낒냈();
			}
		}
		public ChartSeriesDataConverter ActiveConverter
		{
			get
			{
				// Relative and Log map to their converters. Any other DataType yields null, so
				// callers must handle having no converter.
				ChartCashItemSeriesDataType dataType = DataType;
				if (dataType == ChartCashItemSeriesDataType.Relative)
				{
					return relativeDataConverter;
				}
				if (dataType == ChartCashItemSeriesDataType.Log)
				{
					return logDataConverter;
				}
				return null;
			}
		}
		public ChartCashItemSeriesSettings GetCopy()
		{
			// Only the model is carried over. DataType, BasisType, showVolume and the forced
			// aggregation flag start at their defaults, and both converters are new instances.
			return new ChartCashItemSeriesSettings(model);
		}
	}
}

/*
 * Mutable holder for one source item's close, volumes, tick count and right-edge time. The
 * line-break processor fills it from a bar, tick or trade and then turns it into an output bar.
 */
namespace HistoryProcessorContainer
{
	internal sealed class PriceSnapshot
	{
		private long rightBorderTicks;

		private double close;

		private double volume;

		private double quoteAssetVolume;

		private long ticks;

		private double openInterest;

		private double fundingRate;

		public long RightBorderTicks
		{
			get
			{
				return rightBorderTicks;
			}
			set
			{
				rightBorderTicks = value;
			}
		}

		public double Close
		{
			get
			{
				return close;
			}
			set
			{
				close = value;
			}
		}

		public double Volume
		{
			get
			{
				return volume;
			}
			set
			{
				volume = value;
			}
		}

		public double QuoteAssetVolume
		{
			get
			{
				return quoteAssetVolume;
			}
			set
			{
				quoteAssetVolume = value;
			}
		}

		public long Ticks
		{
			get
			{
				return ticks;
			}
			set
			{
				ticks = value;
			}
		}

		public double OpenInterest
		{
			get
			{
				return openInterest;
			}
			set
			{
				openInterest = value;
			}
		}

		public double FundingRate
		{
			get
			{
				return fundingRate;
			}
			set
			{
				fundingRate = value;
			}
		}

		/// <summary>
		/// Open interest and funding rate start as NaN, so snapshots built from bid/ask ticks,
		/// which never set them, carry no value rather than zero.
		/// </summary>
		public PriceSnapshot()
		{
			OpenInterest = double.NaN;
			FundingRate = double.NaN;
		}
	}
}

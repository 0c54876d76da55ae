/*
 * Holds one candle deserialized from the JSON of the REST candles response, using Newtonsoft.Json
 * property names. It also exposes the candle as a trade through IDxFeedTrade. The trade view uses
 * the close as the price and the volume as the size. It takes the aggressor side from whichever
 * optional side volume is present and always reports the trade as valid.
 */
using System;
using System.Linq;
using System.Text.Json;

using DxFeedVendor.API;
using DxFeedVendor.Common;
using DxFeedVendor.Models;

namespace DxFeedVendor.API.REST;

public class DxFeedCandlePriceLevel : IDxFeedTrade
{
	 [Newtonsoft.Json.JsonProperty("eventSymbol")]
        public string Symbol { get; set; }

        [Newtonsoft.Json.JsonProperty("index")]
        public long Index { get; set; }

        [Newtonsoft.Json.JsonProperty("time")]
        public DateTime Time { get; set; }

        [Newtonsoft.Json.JsonProperty("sequence")]
        public long Sequence { get; set; }

        [Newtonsoft.Json.JsonProperty("count")]
        public long Count { get; set; }

        [Newtonsoft.Json.JsonProperty("open")]
        public double Open { get; set; }

        [Newtonsoft.Json.JsonProperty("high")]
        public double High { get; set; }

        [Newtonsoft.Json.JsonProperty("low")]
        public double Low { get; set; }

        [Newtonsoft.Json.JsonProperty("close")]
        public double Close { get; set; }

        [Newtonsoft.Json.JsonProperty("volume")]
        public double Volume { get; set; }

        /// <summary>
        /// These nullable fields stay null when the JSON leaves them out or sends null. The
        /// aggressor check below relies on that to tell a present volume from a missing one.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("vwap")]
        public double? VWAP { get; set; }

        [Newtonsoft.Json.JsonProperty("bidVolume")]
        public double? BidVolume { get; set; }

        [Newtonsoft.Json.JsonProperty("askVolume")]
        public double? AskVolume { get; set; }

        [Newtonsoft.Json.JsonProperty("impVolatility")]
        public double? ImpVolatility { get; set; }

        [Newtonsoft.Json.JsonProperty("openInterest")]
        public double? OpenInterest { get; set; }

        [Newtonsoft.Json.JsonProperty("eventFlags")]
        public int EventFlags { get; set; }

        [Newtonsoft.Json.JsonProperty("eventTime")]
        public int EventTime { get; set; }

        #region ITrade related
        #pragma warning disable CA1033
        /// <summary>
        /// These are explicit interface members, so they can be reached only through an
        /// IDxFeedTrade reference, not through the class itself.
        /// </summary>
        double IDxFeedTrade.Price => Close;
		double IDxFeedTrade.Size => Volume;
		DxFeedAggressorFlag IDxFeedTrade.AggressorFlag
		{
			get
			{
				// Bid volume is checked first, so a candle with both bid and ask volume set
				// reports Sell. NaN counts as missing, so a NaN bid with a real ask gives Buy, and
				// no usable side volume gives Unknown.
				if (BidVolume.HasValue && !double.IsNaN(BidVolume.Value))
					return DxFeedAggressorFlag.Sell;
				if (AskVolume.HasValue && !double.IsNaN(AskVolume.Value))
					return DxFeedAggressorFlag.Buy;
				return DxFeedAggressorFlag.Unknown;
			}
		}
        bool IDxFeedTrade.IsValidTrade => true;
        #pragma warning restore CA1033

		#endregion

		#region Overides
		/// <summary>
		/// Returns string
		/// </summary>
		/// <returns>A string that represents the current object.</returns>
		public override string ToString()
			=> string.Concat(Time, a.z.냸냭(), Open, a.z.냸너(), High, a.z.냸난(), Low, a.z.냸냣(), Close);
		#endregion
}

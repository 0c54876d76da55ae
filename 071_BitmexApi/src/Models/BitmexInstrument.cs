/*
 * Models a tradable instrument read from JSON and keeps it current as newer instrument and
 * position messages arrive. Observable properties are tagged with a scope (instrument details, day
 * bar or quotes), and the update from another instrument turns the scope flags returned by an
 * observer shared by all instances into three booleans. The update from a position fills leverage,
 * initial margin and current risk limit. Helper methods convert quantities between lots and
 * contract units through the underlying-to-position multiplier.
 */
using Bitmex.Api.Business;
using Newtonsoft.Json;
using System;

namespace Bitmex.Api.Models
{
    public class BitmexInstrument
    {
        /// <summary>
        /// One observer serves every instance; the static constructor creates it once, before any
        /// instance or static member is used.
        /// </summary>
        private static readonly BitmexTypeObserver<BitmexInstrument> observer;

        static BitmexInstrument()
        {
            BitmexInstrument.observer = new BitmexTypeObserver<BitmexInstrument>();
        }

        #region Properties of Instrument

        [JsonProperty(PropertyName = "symbol")]
        public String Symbol { get; private set; }

        [JsonProperty(PropertyName = "typ")]
        public String Type { get; private set; }

        [BitmexObservable(BitmexObservableScope.Instrument)]
        [JsonProperty(PropertyName = "expiry")]
        public DateTime? ExpiryDate { get; private set; }

        [BitmexObservable(BitmexObservableScope.Instrument)]
        [JsonProperty(PropertyName = "maxOrderQty")]
        public Double? MaxOrderQuantity { get; private set; }

        [BitmexObservable(BitmexObservableScope.Instrument)]
        [JsonProperty(PropertyName = "maxPrice")]
        public Double? MaxPrice { get; private set; }

        [BitmexObservable(BitmexObservableScope.Instrument)]
        [JsonProperty(PropertyName = "lotSize")]
        public Double? LotSize { get; private set; }

        [BitmexObservable(BitmexObservableScope.Instrument)]
        [JsonProperty(PropertyName = "tickSize")]
        public Double? TickSize { get; private set; }

        [BitmexObservable(BitmexObservableScope.Instrument)]
        [JsonProperty(PropertyName = "referenceSymbol")]
        public String ReferenceSymbol { get; private set; }

        [BitmexObservable(BitmexObservableScope.Instrument)]
        [JsonProperty(PropertyName = "underlying")]
        public String Underlying { get; private set; }

        [BitmexObservable(BitmexObservableScope.Instrument)]
        [JsonProperty(PropertyName = "quoteCurrency")]
        public String QuoteCurrency { get; private set; }

        [BitmexObservable(BitmexObservableScope.Instrument)]
        [JsonProperty(PropertyName = "initMargin")]
        public Double? InitialMargin { get; private set; }

        [BitmexObservable(BitmexObservableScope.Instrument)]
        [JsonProperty(PropertyName = "maintMargin")]
        public Double? MaintMargin { get; private set; }

        [BitmexObservable(BitmexObservableScope.Instrument)]
        [JsonProperty(PropertyName = "fairBasis")]
        public Double? FairBasis { get; private set; }

        [BitmexObservable(BitmexObservableScope.Instrument)]
        [JsonProperty(PropertyName = "fairBasisRate")]
        public Double? FairBasisRate { get; private set; }

        [BitmexObservable(BitmexObservableScope.Instrument)]
        [JsonProperty(PropertyName = "fundingBaseSymbol")]
        public String FundingBaseSymbol { get; private set; }

        [BitmexObservable(BitmexObservableScope.Instrument)]
        [JsonProperty(PropertyName = "fundingQuoteSymbol")]
        public String FundingQuoteSymbol { get; private set; }

        [BitmexObservable(BitmexObservableScope.Instrument)]
        [JsonProperty(PropertyName = "fundingPremiumSymbol")]
        public String FundingPremiumSymbol { get; private set; }

        [BitmexObservable(BitmexObservableScope.Instrument)]
        [JsonProperty(PropertyName = "fundingRate")]
        public Double? FundingRate { get; private set; }

        [BitmexObservable(BitmexObservableScope.Instrument)]
        [JsonProperty(PropertyName = "fundingTimestamp")]
        public DateTime? FundingTimestamp { get; private set; }

        [BitmexObservable(BitmexObservableScope.Instrument)]
        [JsonProperty(PropertyName = "indicativeFundingRate")]
        public Double? IndicativeFundingRate { get; private set; }

        [BitmexObservable(BitmexObservableScope.Instrument)]
        [JsonProperty(PropertyName = "limitUpPrice")]
        public Double? LimitUpPrice { get; private set; }

        [BitmexObservable(BitmexObservableScope.Instrument)]
        [JsonProperty(PropertyName = "limitDownPrice")]
        public Double? LimitDownPrice { get; private set; }

        [BitmexObservable(BitmexObservableScope.DayBar)]
        [JsonProperty(PropertyName = "volume24h")]
        public Int64? Volume24h { get; private set; }

        [BitmexObservable(BitmexObservableScope.DayBar)]
        [JsonProperty(PropertyName = "prevPrice24h")]
        public Double? PrevPrice24h { get; private set; }

        [BitmexObservable(BitmexObservableScope.DayBar)]
        [JsonProperty(PropertyName = "highPrice")]
        public Double? HighPrice { get; private set; }

        [BitmexObservable(BitmexObservableScope.DayBar)]
        [JsonProperty(PropertyName = "lowPrice")]
        public Double? LowPrice { get; private set; }

        [BitmexObservable(BitmexObservableScope.DayBar)]
        [JsonProperty(PropertyName = "lastPrice")]
        public Double? LastPrice { get; private set; }

        [BitmexObservable(BitmexObservableScope.DayBar)]
        [JsonProperty(PropertyName = "lastChangePcnt")]
        public Double? LastChangePercent { get; private set; }

        [BitmexObservable(BitmexObservableScope.DayBar)]
        [JsonProperty(PropertyName = "openInterest")]
        public Int64? OpenInterest { get; private set; }

        [BitmexObservable(BitmexObservableScope.Quotes)]
        [JsonProperty(PropertyName = "bidPrice")]
        public Double? BidPrice { get; private set; }

        [BitmexObservable(BitmexObservableScope.Quotes)]
        [JsonProperty(PropertyName = "askPrice")]
        public Double? AskPrice { get; private set; }

        /// <summary>
        /// Tagged with scope None, which Update never tests; its setter, unlike its neighbours', is
        /// public.
        /// </summary>
        [BitmexObservable(BitmexObservableScope.None)]
        [JsonProperty(PropertyName = "timestamp")]
        public DateTime? TimeStamp { get; set; }

        /// <summary>
        /// Not read from JSON; only the position update sets it, storing 0 when the position uses
        /// cross margin.
        /// </summary>
        public Double Leverage { get; private set; }

        [BitmexObservable(BitmexObservableScope.Instrument)]
        [JsonProperty(PropertyName = "riskLimit")]
        public Int64? BaseRiskLimit { get; private set; }

        [BitmexObservable(BitmexObservableScope.Instrument)]
        [JsonProperty(PropertyName = "riskStep")]
        public Int64? RiskStep { get; private set; }

        [JsonProperty(PropertyName = "settlCurrency")]
        public String SettlementCurrency { get; private set; }

        /// <summary>
        /// The multiplier drives all the lot conversions below; when it is null those methods fall
        /// back to a step of 1 or an unchanged quantity.
        /// </summary>
        [JsonProperty(PropertyName = "underlyingToPositionMultiplier")]
        public Double? UnderlyingToPositionMultiplier { get; private set; }

        /// <summary>
        /// Not read from JSON; set only from a position's risk limit, separate from the base risk
        /// limit above.
        /// </summary>
        public Int64? CurrentRiskLimit { get; private set; }

        #endregion Properties of Instrument

        /// <summary>
        /// The observer compares this instance with the incoming one and returns a scope value;
        /// each out flag is a HasFlag test on it, so one call can set any mix of the three. If the
        /// returned scope holds Quotes and DayBar, level1Updated and dayBarUpdated are true and
        /// instrumentUpdated is false.
        /// </summary>
        public void Update(BitmexInstrument bitmexInstrument, out Boolean level1Updated, out Boolean dayBarUpdated, out Boolean instrumentUpdated)
        {
            var updatedScope = BitmexInstrument.observer.CheckForChanges(this, bitmexInstrument);

            level1Updated = updatedScope.HasFlag(BitmexObservableScope.Quotes);
            dayBarUpdated = updatedScope.HasFlag(BitmexObservableScope.DayBar);
            instrumentUpdated = updatedScope.HasFlag(BitmexObservableScope.Instrument);
        }

        /// <summary>
        /// Copies three position fields into the instrument and sets instrumentUpdated if any of
        /// them changed; it starts false so an unchanged position reports no update.
        /// </summary>
        public void Update(BitmexPosition bitmexPosition, out Boolean instrumentUpdated)
        {
            instrumentUpdated = false;
            // A missing leverage leaves the stored value alone. With CrossMargin true the stored
            // leverage becomes 0 whatever the position says: leverage 10 under cross margin stores
            // 0, and without cross margin stores 10.
            if (bitmexPosition.Leverage.HasValue && bitmexPosition.Leverage.GetValueOrDefault() != this.Leverage)
            {
                this.Leverage = bitmexPosition.CrossMargin.GetValueOrDefault() ? 0 : bitmexPosition.Leverage.Value;
                instrumentUpdated = true;
            }

            // This check has no HasValue guard, so a null initial margin requirement replaces a
            // set value and counts as an update; InitialMargin is also filled from instrument
            // JSON, so the later of the two updates decides it.
            if (bitmexPosition.InitMarginRequested != this.InitialMargin)
            {
                this.InitialMargin = bitmexPosition.InitMarginRequested;
                instrumentUpdated = true;
            }

            // A missing risk limit keeps the current one; the comparison runs only when a value
            // exists.
            if (bitmexPosition.RiskLimit.HasValue && bitmexPosition.RiskLimit.GetValueOrDefault() != this.CurrentRiskLimit)
            {
                this.CurrentRiskLimit = bitmexPosition.RiskLimit;
                instrumentUpdated = true;
            }
        }

        /// <summary>
        /// Returns the lot size expressed in lots: lot size 100 with multiplier 10 gives a step of
        /// 10. If either value is missing the step is 1; a zero multiplier gives infinity rather
        /// than an exception, because the division is in doubles.
        /// </summary>
        public Double GetLotStep()
        {
            if (this.LotSize.HasValue && this.UnderlyingToPositionMultiplier.HasValue)
                return this.LotSize.Value / this.UnderlyingToPositionMultiplier.Value;

            return 1;
        }

        /// <summary>
        /// Multiplies lots into contract units, the inverse of ConvertQuantityToLots: 5 lots with
        /// multiplier 100 becomes 500.
        /// </summary>
        public Double ConvertQuantityFromLots(Double originQuantity)
        {
            if (this.UnderlyingToPositionMultiplier.HasValue)
                return originQuantity * this.UnderlyingToPositionMultiplier.Value;

            return originQuantity;
        }

        /// <summary>
        /// Divides by the multiplier, so 500 with multiplier 100 gives 5 lots; without a multiplier
        /// the quantity is returned as is.
        /// </summary>
        public Double ConvertQuantityToLots(Double originQuantity)
        {
            if (this.UnderlyingToPositionMultiplier.HasValue)
                return originQuantity / this.UnderlyingToPositionMultiplier.Value;

            return originQuantity;
        }

        /// <summary>
        /// Null in gives null out; otherwise this defers to the non-nullable overload.
        /// </summary>
        public Double? ConvertQuantityToLots(Double? originQuantity)
        {
            if (!originQuantity.HasValue)
                return null;

            return this.ConvertQuantityToLots(originQuantity.Value);
        }

        public override String ToString()
        {
            return this.Symbol + " Type: " + this.Type;
        }
    }
}

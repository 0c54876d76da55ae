/*
 * Models a position for one account and symbol as reported in JSON and merges newer reports into
 * an existing instance through an observer shared by all positions. Quantity, entry price,
 * commission, unrealised profit, liquidation price and the open flag carry the observable
 * attribute with scope None; account, symbol, strategy, margin settings and currency carry none.
 * The margin settings (cross margin, leverage, initial margin requirement, risk limit) are also
 * read by the instrument model, which copies them into its own leverage, initial margin and
 * current risk limit.
 */
using Bitmex.Api.Business;
using Newtonsoft.Json;
using System;

namespace Bitmex.Api.Models
{
    public class BitmexPosition
    {
        private static readonly BitmexTypeObserver<BitmexPosition> observer;

        static BitmexPosition()
        {
            BitmexPosition.observer = new BitmexTypeObserver<BitmexPosition>();
        }

        #region All Properties

        [JsonProperty(PropertyName = "account")]
        public Int64 AccountId { get; private set; }

        [JsonProperty(PropertyName = "symbol")]
        public String Symbol { get; private set; }

        [JsonProperty(PropertyName = "strategy")]
        public String Strategy { get; private set; }

        [BitmexObservable(BitmexObservableScope.None)]
        [JsonProperty(PropertyName = "currentQty")]
        public Double? CurrentQuantity { get; private set; }

        [JsonProperty(PropertyName = "openingTimestamp")]
        public DateTime OpenTimestamp { get; private set; }

        [BitmexObservable(BitmexObservableScope.None)]
        [JsonProperty(PropertyName = "avgEntryPrice")]
        public Double? AverageEntryPrice { get; private set; }

        [BitmexObservable(BitmexObservableScope.None)]
        [JsonProperty(PropertyName = "posComm")]
        public Int64? Commission { get; private set; }

        [BitmexObservable(BitmexObservableScope.None)]
        [JsonProperty(PropertyName = "unrealisedPnl")]
        public Int64? UnrealizedGrossPnl { get; private set; }

        /// <summary>
        /// Cross margin is a nullable flag; the instrument reads null as false and keeps the
        /// reported leverage.
        /// </summary>
        [JsonProperty(PropertyName = "crossMargin")]
        public Boolean? CrossMargin { get; private set; }

        [JsonProperty(PropertyName = "leverage")]
        public Double? Leverage { get; private set; }

        [JsonProperty(PropertyName = "initMarginReq")]
        public Double? InitMarginRequested { get; private set; }

        [JsonProperty(PropertyName = "riskLimit")]
        public Int64? RiskLimit { get; private set; }

        [BitmexObservable(BitmexObservableScope.None)]
        [JsonProperty(PropertyName = "liquidationPrice")]
        public Double? LiquidationPrice { get; private set; }

        [BitmexObservable(BitmexObservableScope.None)]
        [JsonProperty(PropertyName = "isOpen")]
        public Boolean? IsOpen { get; private set; }

        [JsonProperty(PropertyName = "currency")]
        public String Currency { get; private set; }

        #endregion All Properties

        /// <summary>
        /// The observer's result is discarded, so this method reports nothing about what changed.
        /// </summary>
        public void Update(BitmexPosition bitmexPosition)
        {
            BitmexPosition.observer.CheckForChanges(this, bitmexPosition);
        }
    }
}

/*
 * Turns the list of active subscription codes into boolean capability flags and uses one of those
 * flags when building candle symbols. The constructor matches each code exactly and
 * case-sensitively against the constants and ignores unknown codes; the parameterless constructor
 * leaves every flag false. GetCandleSymbol collects the optional candle attributes from its
 * parameters in a fixed order and passes them to CandleSymbol.ValueOf.
 */
using System.Collections.Generic;
using System.Linq;
using DxFeedVendor.API.Models;
using DxFeedVendor.Utils;
using TradingPlatform.BusinessLayer;
using com.dxfeed.api.candle;

namespace DxFeedVendor.API
{
    internal class DxFeedUserActiveSubscriptionsManager
    {
        internal const string NTV = "NTV";
        internal const string NBASIC = "NBASIC";
        internal const string CTAUTP = "CTAUTP";
        /// <summary>
        /// Either this code or CTAUTP sets HasCTAUTP.
        /// </summary>
        internal const string CTAUTPNTV = "ctautpNTV";
        internal const string EDGX = "EDGXfod";
        internal const string SCANNER = "CBOEONE-SCAN";

        private readonly string[] activeSubscriptions;
        public bool HasNTV { get; }
        public bool HasCTAUTP { get; }
        public bool HasNBASIC { get; }
        public bool HasEDGXfod { get; }
        public bool SupportScanner { get; }

        public DxFeedUserActiveSubscriptionsManager()
        {
        }

        public DxFeedUserActiveSubscriptionsManager(string[] activeSubscriptions)
            : this()
        {
            this.activeSubscriptions = activeSubscriptions;

            // The array must not be null, since a foreach over null throws; a duplicate code only
            // sets the same flag again.
            foreach (var item in this.activeSubscriptions)
            {
                switch (item)
                {
                    case NTV:
                        HasNTV = true;
                        break;
                    case NBASIC:
                        HasNBASIC = true;
                        break;

                    case CTAUTP:
                    case CTAUTPNTV:
                        HasCTAUTP = true;
                        break;
                    case EDGX:
                        HasEDGXfod = true;
                        break;

                    case SCANNER:
                        SupportScanner = true;
                        break;
                    default:
                        break;
                }
            }
        }

        internal CandleSymbol GetCandleSymbol(GetCandleSymbolParameters parameters)
        {
            // Attributes are added in the order period, price level, price type, close-price type,
            // exchange.
            var attributes = new List<ICandleSymbolAttribute>();

            if (parameters.Period != null)
                attributes.Add(parameters.Period);

            if (parameters.PriceLevel != null)
                attributes.Add(parameters.PriceLevel);

            if (parameters.PriceType != null)
                attributes.Add(parameters.PriceType);

            // Only the Last close-price type adds an attribute; any other value adds none.
            if (parameters.CandleClosePriceType == DxFeedCandleClosePriceType.Last)
                attributes.Add(new HistoryCandleClosePriceTypeAttribute(true));

            // The XNAS exchange attribute is added only for non-crypto XNAS requests when the user
            // has neither CTAUTP code.
            if (parameters.SymbolType != SymbolType.Crypto && parameters.IsXNAS && !this.HasCTAUTP)
            {
                var exchangeCode = DxFeedConst.PredefinedEquitiesExchanges["XNAS"].Code;
                attributes.Add(CandleSymbolAttributes.Exchange.NewExchange(exchangeCode));
            }

            // ValueOf takes the first attribute on its own and the rest as an array. Example: with
            // Period and PriceType set, the call is ValueOf(id, period, [priceType]); with only a
            // period, the single-attribute overload is used; with none, the bare symbol is used.
            if (attributes.Count > 1)
            {
                var first = attributes.First();
                attributes.Remove(first);

                return CandleSymbol.ValueOf(parameters.SymbolId, first, attributes.ToArray());
            }
            else if (attributes.Count == 1)
                return CandleSymbol.ValueOf(parameters.SymbolId, attributes[0]);
            else
                return CandleSymbol.ValueOf(parameters.SymbolId);
        }
    }
}

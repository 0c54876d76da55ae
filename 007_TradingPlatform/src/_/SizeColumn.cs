/*
 * A ladder column whose per-level value is the item's Size. Its total prefers the symbol's total
 * buy and sell quantities and falls back to 낒냁낫's book totals when those are NaN. The header text
 * depends on the quantity data type. The value range combines the bid and ask extremes.
 */
using System;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace 냤
{
    class SizeColumn: 냤냈
    {
        public override string ColumnId {
            get {
                return g.qf.냬냏();
            }
        }

        public SizeColumn(ScalperGeneralSettings settings, DOMDataModelBase model, 
            IModifierKeys modifierKeys, IGetOrderParameters orderParameters, 너.IShowSpread orderTypeProvider,
            너.너낵 columnOwner, INativeWindow nativeWindow) : base(settings, model,
            modifierKeys, orderParameters, orderTypeProvider, columnOwner, nativeWindow) {
            EnabledMBO = true;
        }

        /// <summary>
        /// For Best, both symbol totals must be available. Example: TotalBuyQuantity 100 with
        /// TotalSellQuantity NaN returns BidsTotal + AsksTotal, not 100 plus a book total. Any
        /// other data type yields NaN.
        /// </summary>
        public override double TotalValue {
            get {
                switch (DataType) {
                    case 너.Quantity.Best:
                        if (!double.IsNaN(this.낒날넎.Symbol.TotalBuyQuantity) && !double.IsNaN(this.낒날넎.Symbol.TotalSellQuantity)) {
                            return this.낒날넎.Symbol.TotalBuyQuantity + this.낒날넎.Symbol.TotalSellQuantity;
                        }
                        return this.낒냁낫.BidsTotal + this.낒냁낫.AsksTotal;
                    case global::너.Quantity.Bid:
                        if (!double.IsNaN(this.낒날넎.Symbol.TotalBuyQuantity)) {
                            return this.낒날넎.Symbol.TotalBuyQuantity;
                        }
                        return this.낒냁낫.BidsTotal;
                    case global::너.Quantity.Ask:
                        if (!double.IsNaN(this.낒날넎.Symbol.TotalSellQuantity)) {
                            return this.낒날넎.Symbol.TotalSellQuantity;
                        }
                        return this.낒냁낫.AsksTotal;
                    default:
                        return double.NaN;
                }
            }
        }

        public override string TotalText {
            get {
                return 낒넑낤.FormattedValueProvider.FormatQuantity(TotalValue, 낒날넎.Symbol, Application.Instance.NeedDisplayQuantityInLots(낒날넎.Symbol.SymbolType));
            }
        }

        /// <summary>
        /// The default data type, Bid, and every other type (Ask included) each get their own
        /// header key.
        /// </summary>
        public override void Localize() {
            base.Localize();
            if (DataType == default(global::너.Quantity)) {
                DefaultHeaderText = loc._(g.qf.낺넇(), null, g.qf.낺냾());
            }
            else if (DataType == global::너.Quantity.Bid) {
                DefaultHeaderText = loc._(g.qf.낣낗(), null, g.qf.낺냾());
            }
            else {
                DefaultHeaderText = loc._(g.qf.낣냡(), null, g.qf.낺냾());
            }
        }

        /// <summary>
        /// Returns the larger of the two maximum sizes and the smaller of the two minimum sizes, so
        /// bids and asks share one scale.
        /// </summary>
        protected override (double, double) 난() {
            double item = Math.Max(낒냁낫.MaxBidSize, 낒냁낫.MaxAskSize);
            double item2 = Math.Min(낒냁낫.MinBidSize, 낒냁낫.MinAskSize);
            return (item, item2);
        }

        protected override double 낿(ScalperDataItemBase item) {
            return item.Size;
        }
    }
}

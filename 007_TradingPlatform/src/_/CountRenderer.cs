/*
 * Shows the number of orders at each price row, taken from NumberOrders. DataType selects whether
 * the total and header cover bids, asks or both. The colour range spans both sides.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace 냤
{
    internal class CountRenderer : 냤냈
    {
        public override string ColumnId => g.qf.낺넑();

        /// <summary>
        /// Best sums both sides; for example 12 asks and 30 bids give 42. Bid and Ask return their
        /// own side, and any other DataType gives NaN.
        /// </summary>
        public override double TotalValue =>
            DataType == global::너.Quantity.Best
            ? 낒냁낫.AsksCountTotal + 낒냁낫.BidsCountTotal
            : DataType == global::너.Quantity.Bid
            ? 낒냁낫.BidsCountTotal
            : DataType == global::너.Quantity.Ask
            ? 낒냁낫.AsksCountTotal
            : double.NaN;

        public CountRenderer(ScalperGeneralSettings generalSettings, DOMDataModelBase DOMDataModelBase, IModifierKeys modifierKeys, IGetOrderParameters getOrderParameters, 너.IShowSpread action, 너.너낵 actionCancel, INativeWindow mainWindow) : base(generalSettings, DOMDataModelBase, modifierKeys, getOrderParameters, action, actionCancel, mainWindow)
        {
            // Order counts are shown unformatted.
            AllowFormatQuantity = false;
        }

        /// <summary>
        /// Plain ToString is used, so a NaN total shows as "NaN".
        /// </summary>
        public override string TotalText => TotalValue.ToString();

        public override void Localize()
        {
            base.Localize();

            // Any DataType other than Best or Bid gets the ask header.
            if (DataType == global::너.Quantity.Best)
            {
                DefaultHeaderText = loc.@_(g.qf.낺낵(), null, g.qf.낺났());
            }
            else if (DataType == global::너.Quantity.Bid)
            {
                DefaultHeaderText = loc.@_(g.qf.낺낡(), null, g.qf.낺났());
            }
            else
            {
                DefaultHeaderText = loc.@_(g.qf.낺낲(), null, g.qf.낺났());
            }
        }

        /// <summary>
        /// The range covers both sides: bid max 8 and ask max 5 give 8, and mins 1 and 2 give 1.
        /// </summary>
        protected override (double Tmax, double Tmin) 난()
        {
            var max = Math.Max(낒냁낫.MaxBidCount, 낒냁낫.MaxAskCount);
            var min = Math.Min(낒냁낫.MinBidCount, 낒냁낫.MinAskCount);

            return (max, min);
        }

        protected override double 낿(ScalperDataItemBase value)
        {
            return value.NumberOrders;
        }
    }
}

/*
 * Shows each row's CumulativeCount as a formatted quantity, with the header chosen by DataType. It
 * reports the largest cumulative count among the current rows.
 */
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace 냤
{
    internal class CumulativeCountRenderer : 냤냫
    {
        public override string ColumnId => g.qf.낺낕();

        public CumulativeCountRenderer(ScalperGeneralSettings generalSettings, Level2ModelBase level2DataModel, IModifierKeys modifierKeys) : base(generalSettings, level2DataModel, modifierKeys)
        {
        }

        public override void Localize()
        {
            base.Localize();

            // Any DataType other than Best or Bid gets the ask header.
            if (DataType == global::너.Quantity.Best)
            {
                DefaultHeaderText = loc.@_(g.qf.낺낢(), null, g.qf.낺낶());
            }
            else if (DataType == global::너.Quantity.Bid)
            {
                DefaultHeaderText = loc.@_(g.qf.낺낾(), null, g.qf.낺낶());
            }
            else
            {
                DefaultHeaderText = loc.@_(g.qf.낺낓(), null, g.qf.낺낶());
            }
        }

        /// <summary>
        /// An index at or past Count returns (NaN, ""). A null FormattedValueProvider yields a null
        /// string alongside the raw value.
        /// </summary>
        public override (double Value, string FormattedValue) 냶(int itemIndex)
        {
            var item = 낒날넎.Items;
            if (item.Count > itemIndex)
            {
                // The lots flag depends on the symbol type, so the same count may be shown as lots
                // or as units.
                return (item[itemIndex].CumulativeCount, 낒넑낤.FormattedValueProvider?.FormatQuantity(item[itemIndex].CumulativeCount, 낒날넎.Symbol, Application.Instance.NeedDisplayQuantityInLots(낒날넎.Symbol.SymbolType)));
            }

            return (double.NaN, string.Empty);
        }

        /// <summary>
        /// This returns NaN when there is no model, no items or an empty list; otherwise it returns
        /// the maximum over all items.
        /// </summary>
        public override double 넎()
        {
            if (낒날넎?.Items?.Count > 0)
            {
                return 낒날넎.Items.Max(a => a.CumulativeCount);
            }

            return double.NaN;
        }
    }
}

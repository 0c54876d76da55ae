// DOM control: the DOM ladder's other columns, written from DOMControl's calls (absent from the
// repository): price, other accounts' order comments, cumulative book changes
// (from its liquidity-changes cache) and the volume-analysis columns' refresh modes (the columns are src/_'s;
// the recent bid/ask trade sizes are src/ScalperPriceLadder's).
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers
{
    /// <summary>The price of each row; the session high/low rows are marked when asked.</summary>
    public class PriceRenderer : ScalperColumnRenderer, IScalperCacheClientRenderer
    {
        private readonly IShowSpread control;
        private readonly IShowInSpread tradeObjects;
        private bool highLowVisible;

        /// <summary>The rows should be centred again on the price (the context menu's re-centre).</summary>
        public event Action PriceUpdated;

        /// <summary>The column's use of the recent-trades cache changed.</summary>
        public event Action PriceTicked;

        public bool HighLowVisible
        {
            get => highLowVisible;
            set
            {
                highLowVisible = value;
                PriceTicked?.Invoke();
            }
        }

        public bool DayHighLowZoneVisible { get; set; }

        /// <summary>The price column marks the last traded row, read from the recent-trades cache while the high/low is shown.</summary>
        public bool IsActiveCacheClient => Visible && HighLowVisible;

        public PriceRenderer(ScalperGeneralSettings settings, Level2ModelBase model, IRenderingNativeControl nativeControl, IShowSpread control, IShowInSpread tradeObjects)
            : base(settings, model, nativeControl)
        {
            this.control = control;
            this.tradeObjects = tradeObjects;
            ContentAligment = NativeAlignment.Center;
        }

        public override string GetCellText(ScalperDataItemBase item)
            => item == null || double.IsNaN(item.Price) ? null : Level2Model?.Symbol?.FormatPrice(item.Price) ?? item.Price.ToString(CultureInfo.InvariantCulture);

        protected override Color GetCellBackColor(ScalperDataItemBase item)
        {
            if (item == null)
                return Color.Empty;
            var theme = Application.Instance?.Themes?.SelectedTheme;
            if (HighLowVisible && (item.AdditionalType & (ScalperDataItemAdditionalType.High | ScalperDataItemAdditionalType.Low)) != 0)
                return Color.FromArgb(80, theme?.AccentColor ?? Color.Goldenrod);
            if (DayHighLowZoneVisible && Level2Model != null && item.Price <= Level2Model.CurrentHigh && item.Price >= Level2Model.CurrentLow)
                return Color.FromArgb(25, theme?.AccentColor ?? Color.Goldenrod);
            if ((item.AdditionalType & ScalperDataItemAdditionalType.Last) != 0)
                return Color.FromArgb(60, theme?.AccentColor ?? Color.Goldenrod);
            return Color.Empty;
        }

        public IEnumerable<NativeMenuItem> GetContextMenu()
        {
            yield return new NativeMenuItem { Text = loc._(nameof(PriceUpdated)), Action = _ => PriceUpdated?.Invoke() };
        }
    }

    /// <summary>A column whose values are loaded on request (the comment columns).</summary>
    public abstract class ScalperLabelRenderer : ScalperColumnRenderer
    {
        protected readonly DOMDataModelBase DataModel;
        private volatile Dictionary<double, string> labels = new();

        protected ScalperLabelRenderer(ScalperGeneralSettings settings, DOMDataModelBase dataModel, Level2ModelBase model, IRenderingNativeControl nativeControl)
            : base(settings, model, nativeControl)
        {
            DataModel = dataModel;
        }

        /// <summary>The label of each price (the rows' texts).</summary>
        protected abstract Dictionary<double, string> LoadLabels();

        public void RequestDataReset() => labels = LoadLabels() ?? new Dictionary<double, string>();

        public override void TickAsync()
        {
            base.TickAsync();
            if (Visible)
                RequestDataReset();
        }

        public override string GetCellText(ScalperDataItemBase item) => item != null && labels.TryGetValue(item.Price, out var text) ? text : null;
    }

    /// <summary>The comments of other accounts' orders on the symbol (the orders this ladder did not place), at their prices.</summary>
    public class ExternalOrderCommentRenderer : ScalperLabelRenderer
    {
        public ExternalOrderCommentRenderer(ScalperGeneralSettings settings, DOMDataModelBase dataModel, Level2ModelBase model, IRenderingNativeControl nativeControl)
            : base(settings, dataModel, model, nativeControl) { }

        protected override Dictionary<double, string> LoadLabels()
        {
            var symbol = Level2Model?.Symbol;
            if (symbol == null)
                return null;
            return Core.Instance.GetOrdersAndLocalOrders()
                .Where(o => symbol.IsSameAs(o.Symbol) && o.Account != Level2Model.Account && !string.IsNullOrEmpty(o.Comment))
                .GroupBy(o => symbol.RoundPriceToTickSize(double.IsNaN(o.Price) ? o.TriggerPrice : o.Price, DataModel?.CustomTickSize ?? double.NaN))
                .ToDictionary(g => g.Key, g => string.Join("; ", g.Select(o => o.Comment)));
        }
    }

    /// <summary>The cumulative book changes: the sum of a price's size changes since the values were last reset (the
    /// liquidity changes' cumulative values), per side, on src/_'s book-changes base (no repository twin).</summary>
    internal class ScalperLiquidityCumulativeChangesRenderer : 냤.ScalperLiquidityChangesRendererBase
    {
        public ScalperLiquidityCumulativeChangesRenderer(ScalperGeneralSettings settings, Level2ModelBase model, LiquidityChangesCache cache, IRenderingNativeControl nativeControl) : base(settings, model, cache, nativeControl)
        {
            AllowPositiveNegativeColors = true;
        }

        public override string ColumnId => nameof(ScalperLiquidityCumulativeChangesRenderer) + DataType;

        /// <summary>A rise is written in the rise colours, a fall in the fall colours, no change in the row's text colour.</summary>
        protected override (double bidSize, Brush BidBrush, Brush BidBackgoundBrush, double askSize, Brush askBrush, Brush askBackgoundBrush) 낿(너.LiquidityLevel item, int index)
        {
            var text = 넌(index);
            return (item.Bid.Cumulative, item.Bid.Cumulative == 0 ? text : item.Bid.Cumulative > 0 ? 낒냩넆 : 낒냩냺, item.Bid.Cumulative > 0 ? 낒냩냈 : 낒냩냫,
                item.Ask.Cumulative, item.Ask.Cumulative == 0 ? text : item.Ask.Cumulative > 0 ? 낒냩넆 : 낒냩냺, item.Ask.Cumulative > 0 ? 낒냩냈 : 낒냩냫);
        }

        /// <summary>The side's greatest and least absolute sum (its histogram's scale); (0, 0) without levels.</summary>
        protected override (double min, double max) 낿(ScalperLiquidityChangesDataType dataType)
        {
            var values = 낒냩냍.냬().Select(l => Math.Abs((dataType == ScalperLiquidityChangesDataType.Ask ? l.Ask : l.Bid).Cumulative)).DefaultIfEmpty(0).ToArray();
            return (values.Max(), values.Min());
        }
    }

    public enum VolumeAnalysisRefreshMode
    {
        Calc,
        Restore
    }
}

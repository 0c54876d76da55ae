// The market-depth control's side columns that the repository lacks (written from MarketDepthControl,
// which makes one of each per side on the MD data model; drawn row by row as src/_'s market-depth columns do). The
// separator (냤낫), the cumulative total (냤냳) and the totals row (냤넄) are src/_'s ScalperSeparatorColumn,
// ScalperQuantityColumn and TotalsRowRenderer, the size and price columns (냤냉, 냤넆) src/ScalperColumns' ScalperSizeColumn
// and ScalperPriceColumn (on 냤냿 below), the side strip (냣냈) src/_'s LadderScrollBarRenderer (all joined in
// MarketDepthControl.cs). Header texts are markers.
namespace 냤
{
    using System;
    using System.Drawing;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
    using MDDataModel = global::Platform.Renderers.LadderView.Model.MDDataModel;

    /// <summary>
    /// A market-depth column that writes one value per row of its side (ask or bid), on the row's colours.
    /// </summary>
    internal abstract class MDValueColumn : ScalperMarketDepthColumn
    {
        protected StringFormat valueFormat;

        protected MDValueColumn(ScalperGeneralSettings generalSettings, MDDataModel model, ScalperDataItemType type)
            : base(generalSettings, model, type)
        {
        }

        protected virtual StringAlignment ValueAlignment => StringAlignment.Far;

        /// <summary>The row's text (null or empty: the row shows only its background).</summary>
        protected abstract string GetText(MDDataItem item);

        protected System.Collections.Generic.List<MDDataItem> SideItems
            => itemType == ScalperDataItemType.Ask ? dataModel.AskItems : dataModel.BidItems;

        public override void Draw(Graphics gr)
        {
            if (!Visible)
                return;

            base.Draw(gr);
            if (낒날넎 == null || dataModel.Symbol == null)
                return;

            var items = SideItems;
            for (int i = 0; i < items.Count; i++)
            {
                var item = items[i];
                if (item.Type != itemType)
                    continue;

                var rect = new Rectangle(Rectangle.X, Rectangle.Y + i * 낒날넎.Tick_HeightPixel, Rectangle.Width, 낒날넎.Tick_HeightPixel);
                DrawRow(gr, item, rect);
            }
        }

        protected virtual void DrawRow(Graphics gr, MDDataItem item, Rectangle rect)
        {
            using (var back = new SolidBrush(item.BackColor))
                gr.FillRectangle(back, rect);

            if (낒넑낤.GridType == GridType.Horizontal && item.separatorPen != null)
                gr.DrawLine(item.separatorPen, rect.X, rect.Bottom - 1, rect.Right, rect.Bottom - 1);

            var text = GetText(item);
            if (string.IsNullOrEmpty(text))
                return;

            using (var fore = new SolidBrush(item.FontColor))
                gr.DrawString(text, 낒넑낤.MainTextFont, fore, rect, valueFormat);
        }

        protected string FormatSize(double size)
        {
            var symbol = dataModel.Symbol;
            return 낒넑낤.FormattedValueProvider != null
                ? 낒넑낤.FormattedValueProvider.FormatQuantity(size, symbol, Application.Instance?.NeedDisplayQuantityInLots(symbol.SymbolType) ?? true)
                : symbol.FormatQuantity(size);
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            valueFormat = new StringFormat
            {
                Alignment = ValueAlignment,
                LineAlignment = StringAlignment.Center,
                Trimming = StringTrimming.EllipsisCharacter,
                FormatFlags = StringFormatFlags.NoWrap,
            };
        }

        public override void Localize()
        {
            base.Localize();
            var side = itemType == ScalperDataItemType.Ask ? "Ask" : "Bid";
            DefaultHeaderText = "{" + GetType().Name + "." + side + "}";
            ToolTip = DefaultHeaderText;
        }
    }

    /// <summary>
    /// The base of the repository's size and price columns (src/ScalperColumns: ScalperSizeColumn = the control's size
    /// column, ScalperPriceColumn = its price column): a side column of the MD model under the names they read.
    /// </summary>
    internal abstract class 냤냿 : ScalperMarketDepthColumn
    {
        protected 냤냿(ScalperGeneralSettings generalSettings, MDDataModel model, ScalperDataItemType type) : base(generalSettings, model, type) { }

        protected ScalperDataItemType 낒냁낲 => itemType;

        protected MDDataModel 낒냁낕 => dataModel;
    }

    /// <summary>Volume column: each level's value (price × size), shortened (K, M, B) when <see cref="낒낔냧"/> is set.</summary>
    internal class 냤냰 : MDValueColumn
    {
        public bool 낒낔냧 { get; set; }

        public 냤냰(ScalperGeneralSettings generalSettings, MDDataModel model, ScalperDataItemType type) : base(generalSettings, model, type) { }

        protected override string GetText(MDDataItem item)
        {
            var volume = item.Price * item.Size;
            return Core.Instance.ShortenNumberForDisplay(volume, volume.ToString("#,0.##", System.Globalization.CultureInfo.InvariantCulture), 낒낔냧);
        }
    }

    /// <summary>Orders column: the number of orders at each level (blank where the feed gives none).</summary>
    internal class 냤냍 : MDValueColumn
    {
        public 냤냍(ScalperGeneralSettings generalSettings, MDDataModel model, ScalperDataItemType type) : base(generalSettings, model, type) { }

        protected override string GetText(MDDataItem item) => item.NumberOrders > 0 ? item.NumberOrders.ToString() : string.Empty;
    }

    /// <summary>
    /// Bar column: each level's size as a bar, its length relative to the largest size shown on either side, growing
    /// from the centre divider (bids to the left, asks to the right), with the size written on it at the divider's side;
    /// its total (drawn with <see cref="DOMColumns.DOMColumnBase.TotalAlignment"/>) is the side's total size (shortened when <see cref="낒낔냚"/> is set).
    /// </summary>
    internal class 냤넋 : MDValueColumn
    {
        private Brush barBrush;

        public bool 낒낔냚 { get; set; }

        public 냤넋(ScalperGeneralSettings generalSettings, MDDataModel model, ScalperDataItemType type) : base(generalSettings, model, type)
        {
            IsSupportedUseHeaderLikeTotal = true;
        }

        protected override StringAlignment ValueAlignment => itemType == ScalperDataItemType.Ask ? StringAlignment.Near : StringAlignment.Far;

        public override double TotalValue => itemType == ScalperDataItemType.Ask ? dataModel.AsksTotal : dataModel.BidsTotal;

        public override string TotalText => dataModel.Symbol == null
            ? string.Empty
            : Core.Instance.ShortenNumberForDisplay(TotalValue, FormatSize(TotalValue), 낒낔냚);

        protected override string GetText(MDDataItem item) => Core.Instance.ShortenNumberForDisplay(item.Size, FormatSize(item.Size), 낒낔냚);

        private double maxSize;

        public override void Draw(Graphics gr)
        {
            maxSize = Math.Max(dataModel.AskItems.Select(i => i.Size).DefaultIfEmpty(0).Max(), dataModel.BidItems.Select(i => i.Size).DefaultIfEmpty(0).Max());
            base.Draw(gr);
        }

        protected override void DrawRow(Graphics gr, MDDataItem item, Rectangle rect)
        {
            using (var back = new SolidBrush(item.BackColor))
                gr.FillRectangle(back, rect);

            if (maxSize > 0 && item.Size > 0)
            {
                var width = (int)Math.Round(rect.Width * item.Size / maxSize);
                var bar = itemType == ScalperDataItemType.Ask
                    ? new Rectangle(rect.X, rect.Y + 1, width, rect.Height - 2)
                    : new Rectangle(rect.Right - width, rect.Y + 1, width, rect.Height - 2);
                gr.FillRectangle(barBrush, bar);
            }

            if (낒넑낤.GridType == GridType.Horizontal && item.separatorPen != null)
                gr.DrawLine(item.separatorPen, rect.X, rect.Bottom - 1, rect.Right, rect.Bottom - 1);

            using (var fore = new SolidBrush(item.FontColor))
                gr.DrawString(GetText(item), 낒넑낤.MainTextFont, fore, rect, valueFormat);
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            var theme = Application.Instance?.Themes?.SelectedTheme;
            var color = itemType == ScalperDataItemType.Ask
                ? theme?.SellColor ?? Color.FromArgb(170, 50, 50)
                : theme?.BuyColor ?? Color.FromArgb(40, 140, 80);
            barBrush = new SolidBrush(Color.FromArgb(110, color));
        }
    }
}

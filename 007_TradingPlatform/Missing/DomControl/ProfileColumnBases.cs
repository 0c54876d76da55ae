// DOM columns: the absent base 냤냒 of src/_'s DOM columns that draw their own cells
// (ScalperRendererWithTradesProfile and the book-changes columns on it), written from those columns: a DOM column (cells
// per row of the ladder) with the row's text brush 넌, the row's style 낒 (a highlight of the row: CellStyle of kind CellStyleType), the
// text format 낒낻냷 of the column's alignment, the widest text drawn 낒낻냲 (fitted to on a double click of the header's
// edge), a bracket 낿 around a cell and its context menu. Also the book-changes columns' base ScalperLiquidityChangesRendererBase (ScalperRendererWithTradesProfile
// under the names the columns use), their provider ILiquidityLevelsProvider (the DOM model's liquidity changes) and the histogram's enums.
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers;

namespace 냤
{
    /// <summary>A DOM column that draws its own cells (see the file's head).</summary>
    internal abstract class 냤냒 : ScalperColumnRenderer
    {
        private readonly Dictionary<Color, Brush> textBrushes = new();
        private StringFormat format;
        private NativeAlignment formatAlignment;

        protected 냤냒(ScalperGeneralSettings settings, Level2ModelBase model, IModifierKeys modifierKeys) : base(settings, model, modifierKeys)
        {
        }

        /// <summary>The column's key in saved layouts.</summary>
        public abstract string ColumnId { get; }

        /// <summary>The header text the column names itself by (a hidden-table marker here).</summary>
        public string DefaultHeaderText { get; set; }

        /// <summary>The column's visibility is offered in its settings; its total can be filtered.</summary>
        public bool AllowManageVisibility { get; set; }

        public bool AllowTotalFiltration { get; set; }

        /// <summary>The column's data is being loaded.</summary>
        public virtual bool IsLoading => false;

        /// <summary>The column has a total in the total bar.</summary>
        public bool EnabledTotal { get; set; } = true;

        protected ScalperGeneralSettings 낒넑낤 => GeneralSettings;

        protected Level2ModelBase 낒날넎 => Level2Model;

        /// <summary>The DOM model (price/pixel conversions, scroll pause).</summary>
        protected DOMDataModelBase 낒냁낫 => DomModel;

        /// <summary>The column's total can stand in its header.</summary>
        public bool IsSupportedUseHeaderLikeTotal { get; set; } = true;

        /// <summary>The widest text the column drew (with its padding).</summary>
        public int 낒낻냲 { get; set; }

        /// <summary>The text format of the column's alignment.</summary>
        protected StringFormat 낒낻냷
        {
            get
            {
                if (format == null || formatAlignment != ContentAligment)
                {
                    formatAlignment = ContentAligment;
                    format = new StringFormat
                    {
                        Alignment = ContentAligment == NativeAlignment.Right ? StringAlignment.Far : ContentAligment == NativeAlignment.Center ? StringAlignment.Center : StringAlignment.Near,
                        LineAlignment = StringAlignment.Center,
                        Trimming = StringTrimming.EllipsisCharacter,
                        FormatFlags = StringFormatFlags.NoWrap
                    };
                }
                return format;
            }
        }

        /// <summary>The text brush of the row at the index.</summary>
        protected Brush 넌(int index)
        {
            var items = 낒날넎?.Items;
            var color = items != null && index >= 0 && index < items.Count ? GetCellTextColor(items[index]) : GeneralSettings.MainTextColor?.Color ?? Color.White;
            lock (textBrushes)
            {
                if (!textBrushes.TryGetValue(color, out var brush))
                    textBrushes[color] = brush = new SolidBrush(color);
                return brush;
            }
        }

        /// <summary>The row's highlight (the column's back colour of the row), or none.</summary>
        protected 너.CellStyle 낒(ScalperDataItemBase item)
        {
            var back = GetCellBackColor(item);
            return back.IsEmpty ? new 너.CellStyle(너.CellStyleType.All, null, null, null) : new 너.CellStyle(너.CellStyleType.Highlight, null, new SolidBrush(back), null);
        }

        /// <summary>Draws a bracket on each side of a cell (a 4 px arm, a bar and a 4 px arm, 1 px inside the edge, as the
        /// RendererView scalper renderers draw theirs).</summary>
        protected void 낿(Graphics gr, Rectangle cell, Pen pen)
        {
            gr.DrawLines(pen, new[] { new Point(cell.X + 5, cell.Y + 1), new Point(cell.X + 1, cell.Y + 1), new Point(cell.X + 1, cell.Bottom - 1), new Point(cell.X + 5, cell.Bottom - 1) });
            gr.DrawLines(pen, new[] { new Point(cell.Right - 5, cell.Y + 1), new Point(cell.Right - 1, cell.Y + 1), new Point(cell.Right - 1, cell.Bottom - 1), new Point(cell.Right - 5, cell.Bottom - 1) });
        }

        /// <summary>The items of the column's context menu.</summary>
        public virtual IEnumerable<NativeMenuItem> GetContextMenuItems() => null;

        /// <summary>The column's menu (its context menu's items and those its subclasses add).</summary>
        public virtual IEnumerable<NativeMenuItem> 냭() => GetContextMenuItems();

        public override IEnumerable<NativeMenuItem> GetMenuItems(NativeMouseEventArgs e)
            => Visible && Rectangle.Contains(e.Location) ? 냭() : null;

        public override void FitContentWidth()
        {
            base.FitContentWidth();
            if (낒낻냲 > Rectangle.Width)
                RaiseWidthChanged(낒낻냲);
        }
    }

    /// <summary>
    /// The book-changes columns' base: ScalperRendererWithTradesProfile under the names ScalperLiquidityChangesRenderer/ScalperLiquidityChangesNumbersRenderer use (values and range of
    /// a level 낿, the provider 낒냩냍, the change colours' brushes, formatted values 낒냩넉); its menu's reset item resets the
    /// provider's values for the column (SubscribeProviderReset).
    /// </summary>
    internal abstract class ScalperLiquidityChangesRendererBase : ScalperRendererWithTradesProfile
    {
        protected ScalperLiquidityChangesRendererBase(ScalperGeneralSettings settings, Level2ModelBase model, 난.ILiquidityLevelsProvider provider, IModifierKeys modifierKeys) : base(settings, model, provider, modifierKeys)
        {
        }

        protected 난.ILiquidityLevelsProvider 낒냩냍 => scalperProvider;

        protected Brush 낒냩넆 => positiveBrush;

        protected Brush 낒냩냺 => negativeBrush;

        protected Brush 낒냩냈 => positiveHistogramBrush;

        protected Brush 낒냩냫 => negativeHistogramBrush;

        protected Brush 낒냩냹 => defaultHistogramBrush;

        protected bool 낒냩넉 { get => useFormattedValues; set => useFormattedValues = value; }

        public void SubscribeProviderReset(Action handler) => ContextMenuItemClicked += handler;

        protected abstract (double bidSize, Brush BidBrush, Brush BidBackgoundBrush, double askSize, Brush askBrush, Brush askBackgoundBrush) 낿(너.LiquidityLevel item, int index);

        protected abstract (double min, double max) 낿(ScalperLiquidityChangesDataType dataType);

        protected sealed override (double bidValue, Brush bidFontBrush, Brush bidHistogramBrush, double askValue, Brush askFontBrush, Brush askHistogramBrush) GetLevelValues(너.LiquidityLevel level, int index) => 낿(level, index);

        protected sealed override (double MaxValue, double MinValue) GetValueRange(ScalperLiquidityChangesDataType type) => 낿(type);
    }
}

namespace 난
{
    using System.Collections.Generic;

    /// <summary>The levels a book-changes column reads: a price's level 낿, all levels 냬 (the DOM model's liquidity changes).</summary>
    internal interface ILiquidityLevelsProvider
    {
        bool 낿(double price, out 너.LiquidityLevel level);

        IEnumerable<너.LiquidityLevel> 냬();
    }
}

namespace 너
{
    /// <summary>A row style's kind: none (All), a back/text highlight, or a bracket around the cell.</summary>
    internal enum CellStyleType
    {
        All,
        Highlight,
        Bracket,
        /// <summary>No brushes configured (the ScalperPriceLadder columns' DOMItemBrushesType).</summary>
        None
    }

    /// <summary>How a histogram bar is coloured: its alpha by the value's share of the range, or solid.</summary>
    internal enum 너냐
    {
        낒냶냙,
        낒냶냢
    }

    /// <summary>Where histogram bars stand: from the cell's sides, or from its centre.</summary>
    internal enum 너냜
    {
        낒냶나,
        낒냶넍
    }

    /// <summary>Which way a histogram bar grows: from the right edge leftwards, or from the left edge rightwards.</summary>
    internal enum 너냝
    {
        낒냶냑,
        낒냶넅
    }
}

namespace 난
{
    using System;
    using System.Collections.Generic;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;

    /// <summary>
    /// The price notes column's controller (written from CommentRendererBase/OrderCommentRenderer): switched with the column's visibility, its
    /// settings shown in the column's basic group and its menu items added to the column's menu. Its jobs are the notes'
    /// import and export (src/_'s ScalperComment*Action), which stand on absent wrappers and are out: it offers none.
    /// </summary>
    internal abstract class 난넇 : ICustomizable, IDisposable
    {
        public bool Enabled { get; set; }

        public virtual IList<SettingItem> Settings { get => new List<SettingItem>(); set { } }

        /// <summary>The menu items the controller adds to the column's menu.</summary>
        public virtual IEnumerable<NativeMenuItem> 낰() => Array.Empty<NativeMenuItem>();

        public virtual void Dispose()
        {
        }
    }
}

namespace 냣
{
    /// <summary>The notes column's controller over its per-symbol notes cache.</summary>
    internal class 냣냇 : 난.난넇
    {
        /// <summary>Over the column's notes cache (what the import/export would read and fill).</summary>
        public 냣냇(너.ScalperCommentCache cache)
        {
        }
    }
}

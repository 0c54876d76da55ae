// DOM control: the ladder column base the DOM control lays out (written from DOMControl's and
// TradingObjectsRendererBase's calls; absent from the repository). A column draws one cell per row of the ladder model
// (DOMDataModelBase.Items, row i at IndexToPixel(top, i)) and can be resized by dragging its right edge.
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper
{
    public abstract class ScalperColumnRendererBase : ScalperRendererBase
    {
        private const int ResizeMargin = 3;

        protected readonly ScalperGeneralSettings GeneralSettings;
        private readonly Level2ModelBase level2Model;
        private Action<ScalperColumnUpdate> widthChanged;
        private bool resizing;

        public Level2ModelBase Level2Model => level2Model;

        public DOMDataModelBase DomModel => level2Model as DOMDataModelBase;

        /// <summary>Left-to-right place of the column (the control sorts by it).</summary>
        public int DisplayOrder { get; set; }

        /// <summary>The column width: a fraction of the control's width when columns auto-size, else pixels.</summary>
        public double RelativeWidth { get; set; }

        /// <summary>Hidden from the header's column chooser (the split/merged twin of a shown column).</summary>
        public bool Hidden { get; set; }

        public bool IsLastVisibleColumn { get; set; }

        public IPointToScreen PointToScreenConverter { get; set; }

        public IAutoSizeColumnsControl SupportAutoSizeColumns { get; set; }

        public Font ContentFont { get; set; }

        public NativeAlignment ContentAligment { get; set; } = NativeAlignment.Left;

        public bool AllowCustomizeForeColor { get; set; } = true;

        public bool AllowCustomizeContentAligment { get; set; } = true;

        public bool AllowCustomizeFont { get; set; } = true;

        public bool IsSupportedHighlightingBestAsk { get; set; } = true;

        public bool IsSupportedHighlightingBestBid { get; set; } = true;

        public bool IsSupportedHighlightingSpread { get; set; } = true;

        public bool IsSupportedHighlightingLastTrade { get; set; } = true;

        public bool IsSupportedValueVisualisationSettings { get; set; } = true;

        /// <summary>Horizontal inset of the cells (0: cells fill the column).</summary>
        public int ColumnOffset { get; set; }

        /// <summary>True while the column's edge must not be dragged (e.g. a pop-up over it).</summary>
        public virtual bool ResizeTempDisabled => false;

        /// <summary>The column's total (the total bar shows it).</summary>
        public virtual double TotalValue => double.NaN;

        public virtual string TotalText => string.Empty;

        protected ScalperColumnRendererBase(ScalperGeneralSettings settings, Level2ModelBase model)
        {
            GeneralSettings = settings;
            level2Model = model;
        }

        public void SubscribeOnResize(Action<ScalperColumnUpdate> handler) => widthChanged += handler;

        public void DetachFromWidthChanged(Action<ScalperColumnUpdate> handler) => widthChanged -= handler;

        /// <summary>Asks the control for a width of the column.</summary>
        protected void RaiseWidthChanged(int width) => widthChanged?.Invoke(new ScalperColumnUpdate(this, width));

        /// <summary>Widens/narrows the column to its widest cell text.</summary>
        public virtual void FitContentWidth()
        {
            var font = ContentFont ?? GeneralSettings.MainTextFont;
            if (font == null || Level2Model?.Items == null)
                return;
            var width = 0f;
            using (var bitmap = new Bitmap(1, 1))
            using (var gr = Graphics.FromImage(bitmap))
            {
                width = gr.MeasureString(Name ?? string.Empty, font).Width;
                foreach (var item in Level2Model.Items.ToArray())
                {
                    var text = GetCellText(item);
                    if (!string.IsNullOrEmpty(text))
                        width = Math.Max(width, gr.MeasureString(text, font).Width);
                }
            }
            widthChanged?.Invoke(new ScalperColumnUpdate(this, (int)Math.Ceiling(width) + 6));
        }

        /// <summary>The text of the column's cell for a row (null: an empty cell).</summary>
        public virtual string GetCellText(ScalperDataItemBase item) => null;

        /// <summary>The cell's back colour for a row (empty: none).</summary>
        protected virtual Color GetCellBackColor(ScalperDataItemBase item) => Color.Empty;

        protected virtual Color GetCellTextColor(ScalperDataItemBase item) => GeneralSettings.MainTextColor?.Color ?? Color.White;

        public override void Draw(Graphics gr)
        {
            if (!Visible)
                return;
            base.Draw(gr);
            var model = Level2Model;
            var dom = DomModel;
            if (model?.Items == null)
                return;
            var font = ContentFont ?? GeneralSettings.MainTextFont;
            if (font == null)
                return;
            var items = model.Items.ToArray();
            using var format = new StringFormat
            {
                Alignment = ContentAligment == NativeAlignment.Right ? StringAlignment.Far : ContentAligment == NativeAlignment.Center ? StringAlignment.Center : StringAlignment.Near,
                LineAlignment = StringAlignment.Center,
                Trimming = StringTrimming.None,
                FormatFlags = StringFormatFlags.NoWrap
            };
            for (var i = 0; i < items.Length; i++)
            {
                var y = dom != null ? dom.IndexToPixel(Rectangle.Top, i) : Rectangle.Top + i * model.Tick_HeightPixel;
                if (y > Rectangle.Bottom)
                    break;
                var cell = new Rectangle(Rectangle.X + ColumnOffset, y, Rectangle.Width - 2 * ColumnOffset, model.Tick_HeightPixel);
                var back = GetCellBackColor(items[i]);
                if (!back.IsEmpty)
                    using (var brush = new SolidBrush(back))
                        gr.FillRectangle(brush, cell);
                var text = GetCellText(items[i]);
                if (string.IsNullOrEmpty(text))
                    continue;
                using var textBrush = new SolidBrush(GetCellTextColor(items[i]));
                gr.DrawString(text, font, textBrush, cell, format);
            }
        }

        private bool OnRightEdge(Point p) => Visible && !ResizeTempDisabled && Math.Abs(p.X - Rectangle.Right) <= ResizeMargin && p.Y >= Rectangle.Top && p.Y <= Rectangle.Bottom;

        public override NativeCursors GetCursor(Point location) => resizing || OnRightEdge(location) ? NativeCursors.VSplit : base.GetCursor(location);

        public override bool ProcessMouseDown(ScalperMouseNativeEventArgs e)
        {
            if (e.Button == NativeMouseButtons.Left && OnRightEdge(e.Location))
            {
                resizing = true;
                e.NeedMouseCapture = true;
                return true;
            }
            return false;
        }

        public override bool ProcessMouseMove(ScalperMouseNativeEventArgs e)
        {
            if (!resizing)
                return false;
            widthChanged?.Invoke(new ScalperColumnUpdate(this, Math.Max(1, e.X - Rectangle.Left)));
            e.NeedRedraw = true;
            return true;
        }

        public override bool ProcessMouseUp(ScalperMouseNativeEventArgs e)
        {
            if (!resizing)
                return false;
            resizing = false;
            return true;
        }

        /// <summary>Formats a quantity as the symbol does (lots where the platform shows lots).</summary>
        protected string FormatQuantity(double value)
        {
            var symbol = Level2Model?.Symbol;
            if (symbol == null)
                return value.ToString(System.Globalization.CultureInfo.InvariantCulture);
            var inLots = Application.Instance?.NeedDisplayQuantityInLots(symbol.SymbolType) ?? false;
            return symbol.FormatQuantity(value, inLots, AbbreviateVolumes);
        }
    }

    /// <summary>A column bound to the ladder model that reads the modifier keys (Shift/Ctrl clicks).</summary>
    public abstract class ScalperColumnRenderer : ScalperColumnRendererBase
    {
        protected readonly IModifierKeys Modifier;

        protected ScalperColumnRenderer(ScalperGeneralSettings settings, Level2ModelBase model, IModifierKeys modifier) : base(settings, model)
        {
            Modifier = modifier;
        }
    }
}

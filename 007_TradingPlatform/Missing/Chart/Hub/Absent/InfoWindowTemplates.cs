// Absent from the repository: the info window's templates (how the items are laid out and painted when docked at
// the top, at the bottom or floating) and its template renderers (how the panel follows the mouse), written from
// InfoWindowRenderer. The items are the info window's InfoWindowCore items.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using InfoWindowCore;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

/// <summary>Lays out and paints the visible items ("label value") in a panel, as a row or as a column.</summary>
internal abstract class InfoWindowTemplate
{
    private const int Padding = 4;
    private const int Gap = 10;
    private readonly Dictionary<string, SizeF> sizes = new();
    private SolidBrush labelBrush;
    private SolidBrush valueBrush;
    private SolidBrush backBrush;

    public Rectangle Bounds { get; set; }
    public bool Hover { get; set; }
    public bool ShortMode { get; set; }
    public bool HideNAValues { get; set; }
    public Font LabelFont { get; set; } = SystemFonts.DefaultFont;
    public Font ValueFont { get; set; } = SystemFonts.DefaultFont;
    public Color LabelColor { get; set; } = Color.Gray;
    public Color ValueColor { get; set; } = Color.White;
    public Color BackColor { get; set; } = Color.FromArgb(200, Color.Black);

    /// <summary>True: the items stand in a row (wrapping to the window's width); false: in a column.</summary>
    protected abstract bool InRow { get; }

    /// <summary>Where the panel of that size goes in the window's area.</summary>
    protected abstract Point Place(Rectangle client, Size size);

    /// <summary>Takes the colours again (after they changed).</summary>
    public void Update()
    {
        this.labelBrush?.Dispose();
        this.valueBrush?.Dispose();
        this.backBrush?.Dispose();
        this.labelBrush = new SolidBrush(this.LabelColor);
        this.valueBrush = new SolidBrush(this.ValueColor);
        this.backBrush = new SolidBrush(this.BackColor);
    }

    /// <summary>Forgets the measured text sizes (the fonts or texts changed).</summary>
    public void ClearCache() => this.sizes.Clear();

    public void Draw(Graphics gr, ChartWindow window, List<InfoWindowItem> items)
    {
        if (this.labelBrush == null)
            this.Update();

        var shown = items.Where(i => i.Visible && !(this.HideNAValues && i.FormattedValue == InfoWindowItem.EmptyValue))
            .OrderBy(i => i.SortIndex).ToList();
        if (shown.Count == 0)
            return;

        var client = window.ClientRectangle;
        var cells = new List<(string Label, string Value, RectangleF Rect, float LabelWidth)>();
        float x = Padding, y = Padding, rowHeight = 0, width = 0;
        foreach (var item in shown)
        {
            string label = item.GetLabel(this.ShortMode) ?? string.Empty;
            string value = item.FormattedValue ?? string.Empty;
            var l = this.Measure(gr, label, this.LabelFont);
            var v = this.Measure(gr, value, this.ValueFont);
            float w = l.Width + v.Width, h = Math.Max(l.Height, v.Height);
            if (this.InRow && x > Padding && x + w > client.Width - Padding)
            {
                x = Padding;
                y += rowHeight;
                rowHeight = 0;
            }
            cells.Add((label, value, new RectangleF(x, y, w, h), l.Width));
            if (this.InRow)
            {
                x += w + Gap;
                rowHeight = Math.Max(rowHeight, h);
                width = Math.Max(width, x - Gap);
            }
            else
            {
                y += h;
                width = Math.Max(width, Padding + w);
            }
        }
        float height = (this.InRow ? y + rowHeight : y) + Padding;
        var size = new Size((int)Math.Ceiling(width + Padding), (int)Math.Ceiling(height));
        var origin = this.Place(client, size);
        this.Bounds = new Rectangle(origin, size);

        gr.FillRectangle(this.backBrush, this.Bounds);
        if (this.Hover)
            gr.DrawRectangle(Pens.Gray, this.Bounds);
        foreach (var cell in cells)
        {
            float cx = origin.X + cell.Rect.X, cy = origin.Y + cell.Rect.Y;
            gr.DrawString(cell.Label, this.LabelFont, this.labelBrush, cx, cy);
            gr.DrawString(cell.Value, this.ValueFont, this.valueBrush, cx + cell.LabelWidth, cy);
        }
    }

    private SizeF Measure(Graphics gr, string text, Font font)
    {
        string key = font.GetHashCode() + "\u0001" + text;
        if (!this.sizes.TryGetValue(key, out var size))
            this.sizes[key] = size = gr.MeasureString(text + " ", font);
        return size;
    }
}

/// <summary>The items in rows along the top of the window.</summary>
internal sealed class TopTemplate : InfoWindowTemplate
{
    protected override bool InRow => true;
    protected override Point Place(Rectangle client, Size size) => new(client.Left, client.Top);
}

/// <summary>The items in rows along the bottom of the window.</summary>
internal sealed class BottomTemplate : InfoWindowTemplate
{
    protected override bool InRow => true;
    protected override Point Place(Rectangle client, Size size) => new(client.Left, client.Bottom - size.Height);
}

/// <summary>The floating panel: the items in a column where the panel was put (kept inside the window).</summary>
internal sealed class ChangesDaySummaryTemplate : InfoWindowTemplate
{
    protected override bool InRow => false;

    protected override Point Place(Rectangle client, Size size)
    {
        var at = this.Bounds.Location.IsEmpty ? new Point(client.Left + 10, client.Top + 10) : this.Bounds.Location;
        return new Point(Math.Clamp(at.X, client.Left, Math.Max(client.Left, client.Right - size.Width)),
            Math.Clamp(at.Y, client.Top, Math.Max(client.Top, client.Bottom - size.Height)));
    }
}

/// <summary>How the info panel follows the mouse: its hover and drag state, and where a move puts it (through its position calculator).</summary>
internal abstract class InfoWindowTemplateRenderer
{
    private readonly 난.난냼 calculator;

    protected InfoWindowTemplateRenderer(난.난냼 calculator) => this.calculator = calculator;

    public bool IsMouseIn { get => this.calculator.IsMouseIn; set => this.calculator.IsMouseIn = value; }
    public bool IsMouseLeaveChart { get => this.calculator.IsMouseLeaveChart; set => this.calculator.IsMouseLeaveChart = value; }
    public Point CurrentMousePosition { get => this.calculator.CurrentMousePosition; set => this.calculator.CurrentMousePosition = value; }
    public Point LastMouseMove { get => this.calculator.LastMouseMove; set => this.calculator.LastMouseMove = value; }

    /// <summary>Moves the panel's bounds for the mouse's last move and tells the docking that follows.</summary>
    public InfoWindowDockingType UpdateBounds(ref Rectangle bounds, InfoWindowDockingType docked, Rectangle designBounds, Rectangle contentBounds)
        => this.calculator.낿(ref bounds, docked, designBounds, contentBounds);
}

/// <summary>A panel dragged by the mouse, docking at the top or bottom edge or floating (the chart's InfoWindowPositionCalculator).</summary>
internal sealed class TemplateRenderer : InfoWindowTemplateRenderer
{
    public TemplateRenderer(ChartWindow window) : base(new InfoWindowPositionCalculator(window))
    {
    }
}

/// <summary>A panel attached to the cursor: it stands beside the mouse, inside the window, and keeps its docking.</summary>
internal sealed class ShortTemplate : InfoWindowTemplateRenderer
{
    public ShortTemplate(ChartWindow window) : base(new CursorPositionCalculator(window))
    {
    }

    private sealed class CursorPositionCalculator : 난.난냼
    {
        private const int CursorDistance = 15;
        private readonly ChartWindow window;

        public CursorPositionCalculator(ChartWindow window) => this.window = window;

        public Point LastMouseMove { get; set; }
        public Point CurrentMousePosition { get; set; }
        public bool IsMouseIn { get; set; }
        public bool IsMouseLeaveChart { get; set; } = true;

        public InfoWindowDockingType 낿(ref Rectangle bounds, InfoWindowDockingType docked, Rectangle designRect, Rectangle contentRect)
        {
            var client = this.window?.ClientRectangle ?? Rectangle.Empty;
            int x = this.CurrentMousePosition.X + CursorDistance, y = this.CurrentMousePosition.Y + CursorDistance;
            // On the left of (above) the cursor where the panel would leave the window on the right (bottom).
            if (x + bounds.Width > client.Right)
                x = this.CurrentMousePosition.X - CursorDistance - bounds.Width;
            if (y + bounds.Height > client.Bottom)
                y = this.CurrentMousePosition.Y - CursorDistance - bounds.Height;
            bounds.Location = new Point(Math.Max(client.Left, x), Math.Max(client.Top, y));
            this.LastMouseMove = this.CurrentMousePosition;
            return docked;
        }
    }
}

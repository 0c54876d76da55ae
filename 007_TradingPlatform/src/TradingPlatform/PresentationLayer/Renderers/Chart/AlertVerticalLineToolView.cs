/*
 * Draws a vertical alert line whose label carries a 16x16 switch that turns the alert on or off.
 * Each Draw sets the line colour from the enabled state and lets the base view draw the line and
 * label. It then places the switch next to the first billet, by label rotation and alignment, and
 * paints it. The stored rectangle is the hit area for HandleMouseDown, IsSelectCheck,
 * AllowProcessDoubleClick and GetCursor until the next Draw moves it. OnThemeChanged builds the
 * brushes and pens, and the constructor calls it once.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Drawing;
using TradingPlatform.PresentationLayer.Plugins;
using static TradingPlatform.PresentationLayer.Plugins.Resources;
using D = TradingPlatform.BusinessLayer.Chart.DrawingType;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

[DrawingToolID("3.3", AlertVerticalLineDataCacheTool.DrawingID, ToolCategory = DrawingToolID.XaCategory)]
public class AlertVerticalLineToolView : VerticalLineToolView
{
    public override string Title => StringTable.AlertVerticalLineTitle();

    public override bool AllowTrackCursor => false;

    private const string ICON_ALARM_CLOCK = "\uE94A";

    private SolidBrush _labelActiveBrush;
    private SolidBrush _labelActiveHoverBrush;
    private SolidBrush _labelDisableBrush;
    private SolidBrush _labelDisableHoverBrush;
    private SolidBrush _closeBrush;
    private SolidBrush _closeBackBrush;
    private Pen _lightPen;
    private Pen _darkPen;
    private Rectangle _switchEnabledRectangle;
    private readonly AlertVerticalLineDataCacheTool _alertVerticalLineDataCacheTool;

    public AlertVerticalLineToolView(DataCacheTool tool) : base(tool)
    {
        this._switchEnabledRectangle = new Rectangle(0, 0, 16, 16);
        // Throws InvalidCastException when the tool is of any other type; the typed reference is
        // used to read and flip Enabled and to read the label layout.
        this._alertVerticalLineDataCacheTool = (AlertVerticalLineDataCacheTool)this.dataCacheTool;
        this._alertVerticalLineDataCacheTool.HoverColor = Application.Instance.Themes.SelectedTheme.AccentTextColor;
        this.OnThemeChanged();
    }

    public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
    {
        // The switch rectangle still holds the position from the previous Draw, so hover is tested
        // against where the switch was last painted.
        bool switchEnabledHover = this._switchEnabledRectangle.Contains(param.CursorPosition);
        // && binds tighter than ||. The line counts as hovered when its state is Hovered, or when
        // it is Selected and the cursor is over it. In both cases this is false while the cursor
        // is on the switch.
        bool drawSelect = (this.selection.CurrentState == SelectionState.Hovered || this.selection.CurrentState == SelectionState.Selected && this.IsSelectCheck(param.CursorPosition.X,
                               param.CursorPosition.Y, ww.ClientRectangle)) && !switchEnabledHover;

        this._alertVerticalLineDataCacheTool.IsHovered = drawSelect;

        // A disabled alert uses the theme's secondary text colour instead of its line colour; the
        // tool colour is written only when it differs.
        Color labelColor = this._alertVerticalLineDataCacheTool.LineColor;
        if (!this._alertVerticalLineDataCacheTool.Enabled)
        {
            labelColor = Application.Instance.Themes.SelectedTheme.SecondaryTextColor;
        }

        if (this.dataCacheTool.Color != labelColor)
        {
            this.dataCacheTool.Color = labelColor;
        }

        base.Draw(gr, ww, param);

        // Without a billet there is nothing to anchor the switch to, so it keeps its old position
        // and is not drawn.
        if (this.billetRects.Length == 0)
        {
            return;
        }

        // The two rotation values are compared by their numeric value. With a vertical label the
        // switch sits 3 px left of the billet (X = billet.X - 16 - 3) and 1 px below its top, in
        // the 18 px that DrawBillet left free.
        if ((int)this._alertVerticalLineDataCacheTool.LabelRotation == (int)LabelBasedLineDataCacheTool.LineLabelRotation.Vertical)
        {
            this._switchEnabledRectangle.X = this.billetRects[0].X - this._switchEnabledRectangle.Width - 3;
            this._switchEnabledRectangle.Y = this.billetRects[0].Top + 1;
        }
        else
        {
            // For other rotations, the switch X comes from the line's screen X plus an offset
            // based on the billet height. Y is the billet top minus the billet width plus 1; e.g.
            // Top 200 and Width 60 give Y = 141. An alignment not listed here leaves the switch
            // where it was.
            switch (this._alertVerticalLineDataCacheTool.LabelAlignment)
            {
                case LabelBasedLineDataCacheTool.LineLabelPosition.TopLeft:
                case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleLeft:
                case LabelBasedLineDataCacheTool.LineLabelPosition.BottomLeft:
                    // Left alignments put the switch 3 px right of the line.
                    this._switchEnabledRectangle.X = this.screenPoints[0][0] + 3;
                    this._switchEnabledRectangle.Y = this.billetRects[0].Top - this.billetRects[0].Width + 1;
                    break;

                case LabelBasedLineDataCacheTool.LineLabelPosition.TopCenter:
                case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleCenter:
                case LabelBasedLineDataCacheTool.LineLabelPosition.BottomCenter:
                    // Centre alignments add half the billet height plus 7 px; a billet 20 px high
                    // gives line X + 17.
                    this._switchEnabledRectangle.X = this.screenPoints[0][0] + this.billetRects[0].Height / 2 + 7;
                    this._switchEnabledRectangle.Y = this.billetRects[0].Top - this.billetRects[0].Width + 1;
                    break;

                case LabelBasedLineDataCacheTool.LineLabelPosition.TopRight:
                case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleRight:
                case LabelBasedLineDataCacheTool.LineLabelPosition.BottomRight:
                    // Right alignments add the full billet height plus 8 px; a billet 20 px high
                    // gives line X + 28.
                    this._switchEnabledRectangle.X = this.screenPoints[0][0] + this.billetRects[0].Height + 8;
                    this._switchEnabledRectangle.Y = this.billetRects[0].Top - this.billetRects[0].Width + 1;
                    break;
            }
        }

        // The fill is the primary back colour when enabled and the secondary one when disabled;
        // the border darkens while the cursor is on the switch.
        DrawingHelper.DrawRectangle(gr,
            this._switchEnabledRectangle,
            5,
            null,
            this._alertVerticalLineDataCacheTool.Enabled ? this._closeBrush : this._closeBackBrush,
            Color.Empty,
            switchEnabledHover ? this._darkPen : this._lightPen);

        //ENABLE
        Brush closeBrush;
        // Icon colour is active text when hovering an enabled switch, and primary text when
        // hovering a disabled one or when enabled without hover. It is secondary text when
        // disabled without hover.
        if (switchEnabledHover)
        {
            if (this._alertVerticalLineDataCacheTool.Enabled)
                closeBrush = this._labelActiveHoverBrush;
            else
                closeBrush = this._labelDisableHoverBrush;
        }
        else if (this._alertVerticalLineDataCacheTool.Enabled)
        {
            closeBrush = this._labelActiveBrush;
        }
        else
        {
            closeBrush = this._labelDisableBrush;
        }

        // The glyph from the chart icon font is centred on the point 8 px right of the switch's
        // left edge and 10 px below its top.
        gr.DrawString(ICON_ALARM_CLOCK, Resources.Fonts.ChartIconsFont12, closeBrush, this._switchEnabledRectangle.Left + 8, this._switchEnabledRectangle.Y + 10, Utils.StringFormatCenterCenter);
    }

    /// <summary>
    /// Left empty, so a selected alert line shows no selection markers or anchor points.
    /// </summary>
    protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param) { }

    internal override void HandleMouseDown(ChartMouseNativeEventArgs e)
    {
        // A press on the switch toggles Enabled and consumes the event, so the base view never
        // starts a drag from it.
        if (this._switchEnabledRectangle.Contains(e.Location))
        {
            this._alertVerticalLineDataCacheTool.Enabled = !this._alertVerticalLineDataCacheTool.Enabled;
            e.Handled = true;
            e.NeedRedraw = true;
        }
        else
        {
            base.HandleMouseDown(e);
        }
    }

    public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
    {
        // Counting the switch as part of the tool keeps the hover and selection checks true while
        // the cursor is on it.
        if (this._switchEnabledRectangle.Contains(x, y))
        {
            return true;
        }

        return base.IsSelectCheck(x, y, screenRect);
    }

    public override bool AllowProcessDoubleClick(ChartMouseNativeEventArgs e)
    {
        // Double clicks on the switch are refused, so quick toggling does not reach the base
        // double-click handling.
        return !this._switchEnabledRectangle.Contains(e.X, e.Y) && base.AllowProcessDoubleClick(e);
    }

    internal override NativeCursors GetCursor(ChartMouseNativeEventArgs e)
    {
        if (!this.Locked && e.Window != null)
        {
            // The cursor changes only for an unlocked tool in a known window: None over the switch
            // or label billet, VSplitScroll elsewhere on the tool.
            bool containsPoints = this.IsSelectCheck(e.X, e.Y, e.Window.ClientRectangle);
            if (containsPoints)
            {
                if (this._switchEnabledRectangle.Contains(e.X, e.Y) || this.BilletIsSelectCheck(e.X, e.Y))
                {
                    return NativeCursors.None;
                }

                return NativeCursors.VSplitScroll;
            }
        }

        return NativeCursors.None;
    }

    public override void OnThemeChanged()
    {
        // Runs the base theme handling first, then replaces each brush and pen with ones built
        // from the currently selected theme.
        base.OnThemeChanged();

        this._labelActiveBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
        this._labelActiveHoverBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.ActiveTextColor);
        this._labelDisableBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryTextColor);
        this._labelDisableHoverBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
        this._closeBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryBackColor);
        this._closeBackBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
        this._lightPen = new Pen(Application.Instance.Themes.SelectedTheme.PrimaryBackColor);
        this._darkPen = new Pen(Application.Instance.Themes.SelectedTheme.SecondaryTextColor);
    }

    protected override void DrawBillet(Graphics gr, string text, float startPointX, float startPointY, float endPointX, float endPointY)
    {
        // With a vertical label the billet starts 18 px further right (switch width 16 plus 2).
        // This leaves room for the switch that Draw places on its left.
        if ((int)this._alertVerticalLineDataCacheTool.LabelRotation == (int)LabelBasedLineDataCacheTool.LineLabelRotation.Vertical)
        {
            startPointX += this._switchEnabledRectangle.Width + 2;
        }

        base.DrawBillet(gr, text, startPointX, startPointY, endPointX, endPointY);
    }
}

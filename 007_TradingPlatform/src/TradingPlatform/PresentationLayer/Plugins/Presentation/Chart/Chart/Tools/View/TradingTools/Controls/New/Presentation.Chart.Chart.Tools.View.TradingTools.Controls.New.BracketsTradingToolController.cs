/*
 * Draws an order's trading tool on the chart and adds a small info box, which starts with the text
 * "-", beside one of its own sub-controls. Draw first lets the base class paint. It then sets the
 * tool height from the measured info text, picks the sub-control to anchor to, and places and
 * paints the info box next to it. Hit tests and hover reset also cover the info box. Draw paints
 * the info text with the warning brush that OnThemeChanged last built.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TradingPlatform.PresentationLayer.Plugins.Presentation.Chart.Chart.Tools.View.TradingTools.Controls.New;

internal class BracketsTradingToolController : TradingToolController
{
    private readonly InfoRectangleController infoRectangle;

    private Brush warningTextBrush;

    public override Rectangle Rectangle
    {
        get
        {
            Rectangle rect = base.Rectangle;
            int widthHit = 0;

            // The property pattern also fails on a null renderer, so the bounds are then not
            // widened. With right alignment, a base width of 100 and an info box 30 wide give a
            // width of 130. With left alignment the box sits to the left, and the bounds stay at
            // their base width.
            if (this.tradingToolsRenderer is { TradingToolsAlignment: TradingToolsAlignment.Right })
            {
                widthHit = this.infoRectangle.Rectangle.Width;
            }

            return new Rectangle(rect.X, rect.Y, rect.Width + widthHit, rect.Height);
        }
        set => base.Rectangle = value;
    }

    #region Constructors

    public BracketsTradingToolController(
        IOrder order,
        ChartTradingToolsRenderer chartTradingToolRenderer,
        TradingToolBaseStyle tradingToolBaseStyle,
        BracketsTradingToolStyle bracketsTradingToolStyle
    ) : base(order, chartTradingToolRenderer, tradingToolBaseStyle, bracketsTradingToolStyle)
    {
        this.infoRectangle = new InfoRectangleController
        {
            Text = "-"
        };
    }

    #endregion

    #region Methods

    #region Overrides of TradingToolController

    public override void Initialize()
    {
        base.Initialize();
    }
	public override void Draw(Graphics gr, ChartWindow window)
    {
        base.Draw(gr, window);

        // Float height is truncated, then 1 is added: a measured 14.7 gives a Height of 15, which
        // is also passed to the info box below.
        this.Height = (int)gr.MeasureString(this.infoRectangle.Text, this.tradingToolStyle.FontsProvider.TextFont).Height + 1;

        // Picks the anchor. When collapsed, it is the price label if visible, otherwise the glyph.
        // When expanded without OCO, it is the close glyph if price labels are off in the style,
        // otherwise the price label. With OCO it is always the OCO glyph.
        MouseProcessingObject controller = this.IsCollapsed
            ? this.priceController.IsVisible ? this.priceController : this.glyphController
            : !this.AllowOCO
                ? !this.tradingToolStyle.ShowPriceLabel ? this.closeGlyphController : this.priceController
                : this.ocoGlyphController;


        // Keeps a 4 px gap from the anchor. For left alignment the box's right edge ends 4 px
        // before the anchor: anchor Left 200 with a box width of 40 gives x = 156.
        int x = this.tradingToolsRenderer.TradingToolsAlignment == TradingToolsAlignment.Right
            ? controller.Rectangle.Right + 4
            : controller.Rectangle.Left - this.infoRectangle.Rectangle.Width - 4;

        this.infoRectangle.Location = new Point(x, this.Location.Y);

        this.infoRectangle.Draw(
            gr,
            this.tradingToolStyle.PriceLabelBackgroundStyle.Brush,
            this.tradingToolStyle.PriceLabelBackgroundStyle.Pen,
            this.warningTextBrush,
            this.Height,
            this.tradingToolStyle.FontsProvider.TextFont
        );
    }

    /// <summary>
    /// Short-circuits: if the base tool takes the click, the info box is not tested and raises no
    /// mouse-down.
    /// </summary>
    public override bool CheckMouseDown(ChartMouseNativeEventArgs e)
    {
        return base.CheckMouseDown(e) || this.infoRectangle.CheckMouseDown(e);
    }

    public override bool CheckIsMouseIn(Point point)
    {
        // Same short-circuit as CheckMouseDown: the info box is tested, and raises its move event,
        // only when the base misses.
        return base.CheckIsMouseIn(point) || this.infoRectangle.CheckIsMouseIn(point);
    }

    #endregion

    #region Overrides of Presentation.Chart.Chart.Tools.View.TradingTools.Controls.MouseProcessingObject

    public override void OnThemeChanged()
    {
        base.OnThemeChanged();

        // The null-conditional lets this run even while infoRectangle is not yet assigned.
        this.infoRectangle?.OnThemeChanged();

        this.warningTextBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.WarningColor);
    }

    #endregion

    #region Overrides of TradingToolController

    private protected override void ResetHover()
    {
        base.ResetHover();
        // Clears the info box's hover state along with the base tool's, so no hover highlight is
        // left on it.
        this.infoRectangle.IsHovered = false;
    }

    #endregion

    #endregion
}

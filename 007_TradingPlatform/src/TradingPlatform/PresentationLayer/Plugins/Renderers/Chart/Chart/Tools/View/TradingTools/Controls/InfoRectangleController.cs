/*
 * Wraps a TextRectangleController and exposes it as a MouseProcessingObject. Position, bounds,
 * text, visibility, hover, formatting and drawing are all forwarded to the inner control. The
 * constructor creates the inner control, wires its mouse events to this object's own, and then
 * applies theme brushes, in that order. Subclasses can change the first two steps through the
 * virtual Inintialize and SubscribeEvents.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Renderers;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls;

public class InfoRectangleController : MouseProcessingObject
{
    #region Protected fields

    /// <summary>
    /// Every property and method dereferences this, so it must be set by Inintialize before any of
    /// them is used.
    /// </summary>
    protected TextRectangleController textRectangle;

    #endregion

    #region Public properties

    public Point Location
    {
        get => textRectangle.Location;
        set => textRectangle.Location = value;
    }

    public override Rectangle Rectangle
    {
        get => textRectangle.Rectangle;
        set => textRectangle.Rectangle = value;
    }

    public string Text
    {
        get => textRectangle.Text;
        set => textRectangle.Text = value;
    }

    public bool IsVisible
    {
        get => textRectangle.IsVisible;
        set => textRectangle.IsVisible = value;
    }

    public bool IsHovered
    {
        get => textRectangle.IsHovered;
        set => textRectangle.IsHovered =value;
    }

    public bool HightlightRequired
    {
        get => textRectangle.HightlightRequired;
        set => textRectangle.HightlightRequired = value;
    }

    public StringAlignment TextAlignment
    {
        // Writes straight into the inner control's stringFormat, so the alignment applies to its
        // next draw.
        get => textRectangle.stringFormat.Alignment;
        set => textRectangle.stringFormat.Alignment = value;
    }

    public bool DrawTextOnHover
    {
        get => textRectangle.DrawTextOnHover;
        set => textRectangle.DrawTextOnHover = value;
    }

    public RectangleEdgeFilter EdgeFilter
    {
        get => textRectangle.EdgeFilter;
        set => textRectangle.EdgeFilter = value;
    }

    public int TextYCorrection
    {
        get => textRectangle.TextYCorrection;
        set => textRectangle.TextYCorrection = value;
    }

    public int TextXCorrection
    {
        get => textRectangle.TextXCorrection;
        set => textRectangle.TextXCorrection = value;
    }

    #endregion

    #region Constructors

    /// <summary>
    /// Order matters: SubscribeEvents and OnThemeChanged both dereference textRectangle, which
    /// Inintialize creates. These are virtual calls from a constructor, so overrides run before any
    /// derived constructor body.
    /// </summary>
    public InfoRectangleController()
    {
        this.Inintialize();
        this.SubscribeEvents();

        this.OnThemeChanged();
    }

    #endregion

    #region Methods

    #region Protected

    protected virtual void Inintialize()
    {
        textRectangle = new TextRectangleController();
    }

    protected virtual void SubscribeEvents()
    {
        // Sender and args are dropped. Re-raising through this object's Invoke methods applies its
        // own Enabled flag, so a disabled wrapper swallows events that the inner control still
        // raises.
        textRectangle.OnMouseDown += (a, b) => this.InvokeMouseDown();
        textRectangle.OnMouseMoove += (a, b) => this.InvokeOnMouseMoove();
        textRectangle.OnMouseUp += (a, b) => this.InvokeMouseUp();
    }

    #endregion

    public override bool CheckMouseDown(ChartMouseNativeEventArgs e)
    {
        // A hidden box returns false without testing the inner control, so no mouse-down event
        // fires. CheckIsMouseIn below does not look at visibility.
        return this.IsVisible && textRectangle.CheckMouseDown(e);
    }

    public override bool CheckIsMouseIn(Point point)
    {
        return textRectangle.CheckIsMouseIn(point);
    }

    public override void ProcessMouseUp()
    {
        textRectangle.ProcessMouseUp();
    }

    /// <summary>
    /// Takes separate hover brushes and a hover pen. When they are used is decided by the inner
    /// control.
    /// </summary>
    public void Draw(Graphics gr, Brush backBrush, Brush backHoverBrush, Pen borderPen, Pen borderHoverPen, Brush textBrush, Brush textHoverBrush, int height, Font font)
    {
        textRectangle.Draw(gr, backBrush, backHoverBrush, borderPen, borderHoverPen, textBrush, textHoverBrush, height, font);
    }

    /// <summary>
    /// Overload with a single set of brush and pen. The Brackets tool uses this one.
    /// </summary>
    public void Draw(Graphics gr, Brush backBrush, Pen borderPen,Brush textBrush, int height, Font font)
    {
        textRectangle.Draw(gr, backBrush, borderPen, textBrush, height, font);
    }

    #endregion

    #region Overrides of MouseProcessingObject

    public override void OnThemeChanged()
    {
        base.OnThemeChanged();

        // Normal and hover brushes get the same theme colors, so when the inner control draws with
        // them, hover does not change the background or text color. Each theme change builds new
        // brushes.
        this.textRectangle.BackBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.MiddleBackColor);
        this.textRectangle.BackBrushHover = new SolidBrush(Application.Instance.Themes.SelectedTheme.MiddleBackColor);
        this.textRectangle.TextBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
        this.textRectangle.TextBrushHover = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
    }

    #endregion
}

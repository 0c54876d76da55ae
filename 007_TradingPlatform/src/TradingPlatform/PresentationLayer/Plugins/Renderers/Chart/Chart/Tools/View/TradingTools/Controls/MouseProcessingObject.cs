/*
 * Base for clickable chart elements. Each one holds a rectangle and tests points against it. On a
 * hit it raises mouse-down or mouse-move events, and mouse-up comes through ProcessMouseUp. The
 * Enabled flag gates every event.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls;

public class MouseProcessingObject : IThemeChanged, ILocalizable
{
    #region Events

    public event EventHandler<EventArgs> OnMouseDown;

    public event EventHandler<EventArgs> OnMouseUp;

    public event EventHandler<EventArgs> OnMouseMoove;

    #endregion

    #region Private fields

    /// <summary>
    /// Starts true. When false, the Invoke methods return without raising events, but the Check
    /// methods still return true on a hit.
    /// </summary>
    private bool enabled = true;

    #endregion

    #region Protected fields

    protected Rectangle rectangle;

    #endregion

    #region Public properties

    public bool Enabled
    {
        get => this.enabled;
        set => this.enabled = value;
    }

    public virtual Rectangle Rectangle
    {
        get => this.rectangle;
        set => this.rectangle = value;
    }

    #endregion

    #region Methods

    public virtual bool CheckMouseDown(ChartMouseNativeEventArgs e)
    {
        // Rectangle.Contains excludes the right and bottom edges: a rect at (10,10) sized 20×5
        // contains (29,14) but not (30,14).
        if (this.IsMouseIn(e.Location))
        {
            this.InvokeMouseDown();

            return true;
        }

        return false;
    }

    public virtual bool CheckIsMouseIn(Point point)
    {
        if (this.IsMouseIn(point))
        {
            this.InvokeOnMouseMoove();

            return true;
        }

        return false;
    }

    /// <summary>
    /// Both of these default to the plain hover test, so they also raise the move event on a hit.
    /// </summary>
    public virtual bool CheckIsMouseInForMove(Point point)
    {
        return this.CheckIsMouseIn(point);
    }

    public virtual bool CheckMouseDownOnTriggerZone(ChartMouseNativeEventArgs e)
    {
        return this.CheckIsMouseIn(e.Location);
    }

    public virtual void ProcessMouseUp()
    {
        this.InvokeMouseUp();
    }

    protected void InvokeMouseDown()
    {
        if (!this.Enabled)
        {
            return;
        }

        this.OnMouseDown?.Invoke(this, EventArgs.Empty);
    }

    protected void InvokeOnMouseMoove()
    {
        if (!this.Enabled)
        {
            return;
        }

        this.OnMouseMoove?.Invoke(this, EventArgs.Empty);
    }

    protected void InvokeMouseUp()
    {
        if (!this.Enabled)
        {
            return;
        }

        this.OnMouseUp?.Invoke(this, EventArgs.Empty);
    }

    private bool IsMouseIn(Point point)
    {
        // Reads the virtual property rather than the field, so overridden bounds, such as the
        // Brackets tool's widened rect, are the ones tested.
        return this.Rectangle.Contains(point);
    }

    #endregion

    #region Implementation of IThemeChanged

    /// <summary>
    /// Empty hook. Subclasses rebuild their brushes here.
    /// </summary>
    public virtual void OnThemeChanged()
    {
    }

    #endregion

    #region Implementation of ILocalizable

    public virtual void Localize()
    {
    }

    #endregion
}

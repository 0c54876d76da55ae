/*
 * Lays out the bottom strip of a chart container and adds some drawing on top of the base output.
 * LayoutWindows does nothing until HorizontalScaleRenderer is assigned. It places a 20-pixel
 * scroller along the bottom and a 45-pixel zoom block in the left padding. The horizontal scale
 * goes right of the padding and is raised when the scroller is shown. The child windows are then
 * sized to the height above the zoom block. Draw fills the left-padding part of each non-main
 * window's header and draws a line along the bottom edge.
 */
namespace 넎;

using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Chart;

/// <inheritdoc />
internal sealed class NumberChartWindowContainer : SeriesChartWindowContainer
{
    /// <summary>
    /// The horizontal scale renderer.
    /// </summary>
    public ChartNumberHorizontalScaleRenderer HorizontalScaleRenderer;

    /// <inheritdoc />
    public override void LayoutWindows()
    {
        if (HorizontalScaleRenderer == null)
        {
            return;
        }

        var left = mainWindow.PaddingLeft;
        int zoomBlockHeight = 45;

        scrollerRenderer.Rectangle.X = 0;
        scrollerRenderer.Rectangle.Width = Rectangle.Width + 1;
        scrollerRenderer.Rectangle.Y = Rectangle.Height - 20;
        scrollerRenderer.Rectangle.Height = 20;
        zoomRenderer.Rectangle.X = 1;
        zoomRenderer.Rectangle.Y = Rectangle.Height - zoomBlockHeight;
        zoomRenderer.Rectangle.Width = left;
        zoomRenderer.Rectangle.Height = zoomBlockHeight;
        zoomRenderer.Visible = true;

        // Rectangle is a struct, so this copy is edited and then written back to the renderer at
        // the end.
        Rectangle horizantalScaleRendererRectangle = HorizontalScaleRenderer.Rectangle;
        int actual_Height = 20;
        horizantalScaleRendererRectangle.X = mainWindow.PaddingLeft + 1;

        if (scrollerRenderer.Visible && scrollerRenderer.AdditionalVisability)
        {
            // With height 300 and a visible 20-pixel scroller, Y is 300 − 10 − 20 − 2 = 268;
            // otherwise it is 280. The scale is 22 pixels tall in both cases.
            horizantalScaleRendererRectangle.Y = Rectangle.Height - scrollerRenderer.Rectangle.Height / 2 - actual_Height - 2;
        }
        else
        {
            horizantalScaleRendererRectangle.Y = Rectangle.Height - actual_Height;
        }

        horizantalScaleRendererRectangle.Height = actual_Height + 2;
        horizantalScaleRendererRectangle.Width = Rectangle.Width - mainWindow.PaddingLeft - 1;
        HorizontalScaleRenderer.Rectangle = horizantalScaleRendererRectangle;

        // Child windows share the height left above the 45-pixel zoom block.
        int treeHeight = Rectangle.Height - zoomBlockHeight;
        ResizeWindows(treeHeight);
    }

    /// <inheritdoc />
    public override void Draw(Graphics gr, object advParams = null)
    {
        base.Draw(gr, advParams);

        for (int i = 0; i < Windows.Count; i++)
        {
            try
            {
                Windows[i].GetWindowHeaderRectangle(out Rectangle outerRectangle, out Rectangle closeButtonRectangle, out Rectangle indicatorSettingsRectangle);
                // The header's settings area is widened to cover the window's whole left padding.
                indicatorSettingsRectangle.X = 0;
                indicatorSettingsRectangle.Width = Windows[i].PaddingLeft;

                if (!Windows[i].IsMainWindow)
                {
                    gr.FillRectangle(splitterBrush, indicatorSettingsRectangle);
                }
            }
            catch (Exception ex)
            {
                // A failure for one window is logged, and the remaining windows are still drawn.
                Core.Instance.Loggers.Log(ex);
            }
        }

        gr.DrawLine(new Pen(splitterBrush.Color), 0, Rectangle.Height - 1, Rectangle.Width - 1, Rectangle.Height - 1);
    }
}

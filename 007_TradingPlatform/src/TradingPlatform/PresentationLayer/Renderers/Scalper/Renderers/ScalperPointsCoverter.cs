/*
 * Maps a price to a vertical pixel position on a price ladder, using the row height, total height
 * and first item's price from the DOMDataModelBase given to the internal constructor. Every other
 * conversion method returns 0. Dispose drops the model reference, and after that GetScreenYFast
 * returns 0.
 */
using System;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers;

public class ScalperPointsCoverter : IPointsConverter, IDisposable
{
    private DOMDataModelBase dOMDataModel;

    internal ScalperPointsCoverter(DOMDataModelBase dOMDataModel)
    {
        this.dOMDataModel = dOMDataModel;
    }

    public double GetBarIndex(double timeX)
    {
        return 0.0;
    }

    public double GetBarIndexByScreenX(double screenX)
    {
        return 0.0;
    }

    public double GetDataX(double x)
    {
        return 0.0;
    }

    public double GetDataY(double y)
    {
        return 0.0;
    }

    public double GetScreenX(double timeX, PointConverterSettings settings = null)
    {
        return 0.0;
    }

    public double GetScreenX(int barIndex)
    {
        return 0.0;
    }

    public double GetScreenY(double priceY)
    {
        return 0.0;
    }

    public double GetScreenYFast(double priceY, int bottom)
    {
        // Returns 0 when there is no model, including after Dispose, or when there are no rows to
        // anchor on.
        if (dOMDataModel is null || dOMDataModel.Items.Count == 0)
            return 0.0;

        if (dOMDataModel.Tick_HeightPixel == 0)
            return 0;

        // Example: bottom 500, Height 400 and Tick_HeightPixel 20 give baseTop 120. With a first
        // price of 100.5, priceY 100.0 and tick size 0.25, delta is 2 ticks, so the result is 120
        // + 40 + 1 = 161.
        var baseTop = bottom - dOMDataModel.Height + dOMDataModel.Tick_HeightPixel;
        var tickSize = dOMDataModel.UseCustomTickSize ? dOMDataModel.CustomTickSize : dOMDataModel.Symbol.TickSize;
        var customTickSize = dOMDataModel.UseCustomTickSize ? dOMDataModel.CustomTickSize : double.NaN;
        var delta = dOMDataModel.Symbol.RoundPriceToTickSize(dOMDataModel.Items[0].Price - priceY, customTickSize) / tickSize;
        return baseTop + (delta * dOMDataModel.Tick_HeightPixel) + 1;
    }

    public void Dispose()
    {
        dOMDataModel = null;
    }
}

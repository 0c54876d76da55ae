// Chart centre (h/chartE): a price as a chart shows it: the chart's custom tick size (when it uses one) may carry
// more decimals than the symbol's precision. Written from the renderers' calls symbol.FormatPrice(price, chart model).
using System;
using System.Globalization;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public static partial class SymbolExtensions
    {
        public static string FormatPrice(this Symbol symbol, double price, ChartMvcModel model)
        {
            if (model == null || !model.UseCustomTickSize || double.IsNaN(price))
                return symbol.FormatPrice(price);
            int precision = Math.Max(symbol.Precision, model.CustomTickSizePrecision);
            return price.ToString("F" + precision, CultureInfo.InvariantCulture);
        }
    }
}

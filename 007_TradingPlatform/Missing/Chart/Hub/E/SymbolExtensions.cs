// Chart centre (h/chartE): a price as a chart shows it. The repository's Renderers/SymbolExtensions.cs holds this
// form beside the DOM's, but stays out: its DOM form needs the scalper's DOMDataModelBase, which is not in the build.
// Written from the chart renderers' calls: with the chart's custom tick size the price is rounded to that tick and
// shown with its decimals; else the symbol's own format.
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
            price = symbol.RoundPriceToTickSize(price, model.CustomTickSize);
            return price.ToString("F" + model.CustomTickSizePrecision, CultureInfo.InvariantCulture);
        }
    }
}

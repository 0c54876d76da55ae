/*
 * Carries the inputs and shared settings for a volume profile rendering pass. The constructor
 * receives the profile parameters, symbol, drawing area and point converter, and fixes defaults
 * for the remaining values. Callers then adjust scale, step, tick size, aggregation level, price
 * range and line options through the public setters.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;
public partial class VolumeProfileRendererData
{
    public VolumeProfileParameters[] Parameters { get; private set; }
    public Symbol Symbol { get; private set; }
    public Rectangle Area { get; private set; }
    public IPointsConverter PointsConverter { get; private set; }
    public int XScale { get; set; }
    public int FixedPriceRectangeHeight { get; set; }

    public TradingPlatform.PresentationLayer.Renderers.Chart.Chart? Chart { get; set; }
    public int CustomStep { get; set; }
    public double? CustomSymbolTickSize { get; set; }
    public ProfileIntersectionInfo? ProfileIntersectionInfo { get; set; }
    public int VolumeAnalysisForcedAggregationLevel { get; set; }
    public IFormattedValueProvider? FormattedValueProvider { get; set; }

    // values
    public double MinPrice { get; set; }
    public double MaxPrice { get; set; }
    public bool IncludeEmptyLevels { get; set; }
    public bool UseMinMaxValuesFromAllProfiles { get; set; }
    public bool ConsiderExtendingLinesBeyondVisibleZone { get; set; }

    public VolumeProfileRendererData(VolumeProfileParameters[] histogramParameters,
                                 Symbol symbol,
                       Rectangle area,
                       IPointsConverter pointsConverter)
    {
        Parameters = histogramParameters;
        Symbol = symbol;
        Area = area;
        PointsConverter = pointsConverter;
        CustomStep = 1;
        CustomSymbolTickSize = null;
        ProfileIntersectionInfo = null;
        VolumeAnalysisForcedAggregationLevel = 1;
        FormattedValueProvider = null;
        // These are sentinel start values, and double.MinValue is the most negative double. Any
        // real price, say 105.25, is below MinPrice and above MaxPrice, so it replaces each on the
        // first min or max comparison.
        MinPrice = double.MaxValue;
        MaxPrice = double.MinValue;
        UseMinMaxValuesFromAllProfiles = false;
        ConsiderExtendingLinesBeyondVisibleZone = false;
    }
}

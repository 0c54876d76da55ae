using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;
using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;

/// <summary>
/// Represents data for choosing existing columns and forming the new ones.
/// </summary>
public class InfoWindowData
{
    /// <summary>
    /// Gets or initializes bar index.
    /// </summary>
    public int BarIndex { get; init; }

    /// <summary>
    /// Set once at construction, like BarIndex.
    /// </summary>
    public bool IsAbbreviate { get; init; }

    /// <summary>
    /// Gets or sets TPO chart item.
    /// </summary>
    public TPOChartItem TPOItem { get; set; }

    /// <summary>
    /// Gets or sets DOM surface info item.
    /// </summary>
    public DomSurfaceInfoItem DomSurfaceInfoItem { get; set; }
}

using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

/// <summary>
/// The TPO settings' stores that no part of the class declares (the others are in TPOChartSettings.Defaults.cs):
/// the profile gap and frame lines, the volume-analysis step link, the marker line modes, the value-area width,
/// the fixed ratio and the profile row count.
/// </summary>
public partial class TPOChartSettings
{
    int marginBetweenProfiles;
    int profileFrameWidthHovered = 1;
    LineStyle profileFrameStyleHovered = LineStyle.Solid;
    int profileFrameWidthSelected = 1;
    LineStyle profileFrameStyleSelected = LineStyle.Solid;
    bool initialBalanceShowOpenPriceMarkerOnIBBar;
    bool synchronizeVolumeAnalysisCustomStep;
    TPODrawLinesMode openMarkersDrawLinesMode;
    TPODrawLinesMode closeMarkersDrawLinesMode;
    int vaWidthPercentage;
    bool fixedRatio;
    bool showProfileRowCount;
}

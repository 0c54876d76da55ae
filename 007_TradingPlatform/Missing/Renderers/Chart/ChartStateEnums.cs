// Chart centre: small enums the chart's renderers and tools name and no file of the repository defines
// (members as the callers use them).
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>Whether the info window is being dragged by the mouse (InfoWindowRenderer).</summary>
    public enum MOUSE_STATE
    {
        IDLE,
        BUSY
    }

    /// <summary>What a press on the time-to-next-bar label started (ChartTimeToNextBarRenderer).</summary>
    public enum MoveTypeEnum
    {
        NoMove,
        MoveText
    }

    /// <summary>What a press on a zone of the end-of-bar panel started (ChartEndOfBarRenderer).</summary>
    public enum ZoneEventType
    {
        None,
        Drag
    }

    /// <summary>The bar price an end-of-bar order is placed at (ChartEndOfBarRenderer).</summary>
    public enum OrderPriceType
    {
        Close,
        Open,
        High,
        Low,
        Bid
    }

    /// <summary>Where a custom profile's POC/value-area line meets the price level (CustomProfileDataCacheTool).</summary>
    public enum PriceLevelIntersectionType
    {
        DoNot,
        Top,
        Middle,
        Bottom
    }

    /// <summary>How far a profile's POC/value-area lines are drawn (the step profile renderer).</summary>
    public enum ProfileLineExtension
    {
        None,
        ToProfileEnd,
        UntilTouched,
        ToRightEdge
    }

    /// <summary>How the VWAP line is drawn: as a line or as filled bands (VwapRendererSettings).</summary>
    public enum VwapDrawingMode
    {
        PriceLine,
        FillSpace,
        // the VWAP line renderer's and the VWAP drawing's names: one colour, or coloured by direction
        OneColor = PriceLine,
        Colors = FillSpace
    }
}

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils
{
    /// <summary>The group a volume-analysis field belongs to (VolumeProfileUtils.GetFieldType).</summary>
    internal enum VolumeAnalysisFieldGroup
    {
        Volume,
        Trades,
        Delta,
        Other
    }
}

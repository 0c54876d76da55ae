namespace TradingPlatform.BusinessLayer.Chart;

/// <summary>A drawing (drawing tool) placed on a chart: its identity, kind, symbol, anchor points, availability and settings.</summary>
public partial interface IDrawing : ICustomizable
{
    string Id { get; }
    int IdNumber { get; }
    string Name { get; }
    DrawingType Type { get; }
    Symbol Symbol { get; set; }
    DrawingAvailability Availability { get; }
    bool SupportGlobalAvailability { get; }
    DrawingState State { get; set; }

    /// <summary>The anchor points: [i][0] the time (ticks), [i][1] the price.</summary>
    double[][] Points { get; set; }

    /// <summary>How many of the points are placed.</summary>
    int PointsInitialized { get; set; }
}

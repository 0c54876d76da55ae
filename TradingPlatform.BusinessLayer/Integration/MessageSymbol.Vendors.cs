using System.Reflection;

namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageSymbol
{
    /// <summary>How long the vendor delays the instrument's quotes.</summary>
    public TimeSpan QuoteDelay { get; set; }

    /// <summary>How a trade's side is found for the delta (aggressor flag or tick direction).</summary>
    public DeltaCalculationType DeltaCalculationType { get; set; }

    // Whether the platform may compute these from the quotes itself (true) or takes them only from the vendor (false).
    public bool AllowCalculateRealtimeChange { get; set; } = true;
    public bool AllowCalculateRealtimeTicks { get; set; } = true;
    public bool AllowCalculateRealtimeVolume { get; set; } = true;
    public bool AllowCalculateRealtimeTrades { get; set; } = true;

    /// <summary>Whether prices may be shortened to the tick size's decimals.</summary>
    public bool AllowAbbreviatePriceByTickSize { get; set; } = true;

    /// <summary>A copy of another instrument (every property of it), to be changed without touching the original.</summary>
    public MessageSymbol(MessageSymbol other)
    {
        foreach (var property in typeof(MessageSymbol).GetProperties(BindingFlags.Public | BindingFlags.Instance))
        {
            if (property.CanRead && property.CanWrite && property.GetIndexParameters().Length == 0)
                property.SetValue(this, property.GetValue(other));
        }
    }
}

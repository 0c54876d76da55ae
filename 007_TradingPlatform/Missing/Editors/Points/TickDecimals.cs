using System.Globalization;

namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>A variable tick without its own precision is shown with the decimals of its tick size (VariableTick.Precision:
/// "null: from the tick size"); used by the drawing points editor.</summary>
internal static class TickDecimals
{
    internal static int Of(double tickSize)
    {
        var text = ((decimal)tickSize).ToString(CultureInfo.InvariantCulture).TrimEnd('0');
        int dot = text.IndexOf('.');
        return dot < 0 ? 0 : text.Length - dot - 1;
    }
}

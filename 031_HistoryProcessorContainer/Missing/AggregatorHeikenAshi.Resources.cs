// Hidden-string accessor the part calls and nothing holds: each member returns a marker made from its own name (no text is decoded).
// It sits in AggregatorHeikenAshi (not in the AggregatorHeikenAshi.Utils.Settings the processor imports) because the global
// namespace Resources (Resources.StringTable) would hide an imported type of that name.
namespace AggregatorHeikenAshi.Utils.Settings { }

namespace AggregatorHeikenAshi
{
internal static class Resources
{
    internal static string HeikenAshiAggregationError => "{HeikenAshiAggregationError}";
    internal static string HeikenAshiSmoothingNoInteriorsError => "{HeikenAshiSmoothingNoInteriorsError}";
    internal static string HeikenAshiSmoothingShouldNotHappenError => "{HeikenAshiSmoothingShouldNotHappenError}";
    internal static string Heiken_Ashi_Processor_Advertising_Link_Text => "{Heiken_Ashi_Processor_Advertising_Link_Text}";
    internal static string Heiken_Ashi_Processor_Advertising_Text => "{Heiken_Ashi_Processor_Advertising_Text}";
    internal static string Heiken_Ashi_Processor_Interior_Aggregation_Creation_Error => "{Heiken_Ashi_Processor_Interior_Aggregation_Creation_Error}";
    internal static string Heiken_Ashi_Processor_Invalid_Type => "{Heiken_Ashi_Processor_Invalid_Type}";
}
}

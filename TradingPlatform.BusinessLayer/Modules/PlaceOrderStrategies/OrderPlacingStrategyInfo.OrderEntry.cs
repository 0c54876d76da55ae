using System.Reflection;

namespace TradingPlatform.BusinessLayer.Modules.PlaceOrderStrategies;

public partial class OrderPlacingStrategyInfo
{
    /// <summary>Why the strategy is obsolete: its type's [Obsolete] message ("obsolete" where it gives none); null for a
    /// current strategy.</summary>
    public string ObsoleteText
        => this.Type?.GetCustomAttribute<ObsoleteAttribute>() is { } obsolete
            ? string.IsNullOrEmpty(obsolete.Message) ? "obsolete" : obsolete.Message
            : null;
}

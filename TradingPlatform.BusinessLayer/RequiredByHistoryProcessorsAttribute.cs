namespace TradingPlatform.BusinessLayer;

/// <summary>Marks a history processor's members the aggregation registry calls (e.g. its static GetInfo).</summary>
[AttributeUsage(AttributeTargets.Method | AttributeTargets.Class | AttributeTargets.Constructor)]
public sealed class RequiredByHistoryProcessorsAttribute : Attribute
{
}

namespace TradingPlatform.BusinessLayer;

/// <summary>Marks a public member as not part of the published programming interface (it only marks; nothing reads it here).</summary>
[AttributeUsage(AttributeTargets.All, Inherited = false)]
public sealed class NotPublishedAttribute : Attribute
{
}

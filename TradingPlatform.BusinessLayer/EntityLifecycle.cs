namespace TradingPlatform.BusinessLayer;

/// <summary>What happened to an entity: added, changed or removed.</summary>
public enum EntityLifecycle
{
    Added,
    Updated,
    Removed,
    Remove = Removed,
    Created = Added,
    Deleted = Removed,
}

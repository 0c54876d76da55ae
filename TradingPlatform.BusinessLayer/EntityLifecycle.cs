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
    /// <summary>An entity that can be removed by its user (alert monitors rebuild their conditions for it).</summary>
    Removable,
    /// <summary>An entity about to be removed (its users let go of it).</summary>
    Removing,
    // the alerts manager's names (046)
    New = Added,
    Delete = Removed,
}

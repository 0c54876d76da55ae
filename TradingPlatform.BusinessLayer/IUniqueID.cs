namespace TradingPlatform.BusinessLayer;

/// <summary>An object with an id of its own.</summary>
public interface IUniqueID
{
    string UniqueId { get; }
}

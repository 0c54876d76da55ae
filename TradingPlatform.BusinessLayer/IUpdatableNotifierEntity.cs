namespace TradingPlatform.BusinessLayer;

/// <summary>An entity that tells when it was updated (symbols, accounts).</summary>
public interface IUpdatableNotifierEntity<T>
{
    event Action<T> Updated;
}

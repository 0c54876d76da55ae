namespace Mitano.Utilities.ResponseWaiter;

/// <summary>
/// A reply that carries the key of the request it answers.
/// </summary>
public interface IResponse<TKey>
{
    TKey Key { get; }
}

namespace Mitano.Utilities.ResponseWaiter;

/// <summary>
/// A request that names the key its reply will carry.
/// </summary>
public interface IRequest<TKey>
{
    TKey ResponseKey { get; }
}

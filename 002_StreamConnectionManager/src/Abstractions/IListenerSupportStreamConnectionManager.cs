namespace StreamConnectionManager.Abstractions;

/// <summary>
/// The factory's view of a manager: the listeners registered on it.
/// </summary>
public interface IListenerSupportStreamConnectionManager : IStreamConnectionManager
{
    IStreamListener[] Listeners { get; }

    void AddListener(IStreamListener streamListener);

    void RemoveListener(IStreamListener streamListener);
}

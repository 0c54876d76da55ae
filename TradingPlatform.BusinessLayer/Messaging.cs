namespace TradingPlatform.BusinessLayer;

/// <summary>A service that sends the user's alerts as messages (e.g. a chat bot).</summary>
public interface IMessenger
{
    string Name { get; }

    void SendMessage(MessengerMessage message, CancellationToken token);
}

/// <summary>A message a messenger sends: a title and a text.</summary>
public class MessengerMessage
{
    public string Title { get; set; }
    public string Text { get; set; }
}

/// <summary>Names of the messengers the platform knows.</summary>
public static class KnownMessengers
{
    public const string Telegram = "Telegram";
}

/// <summary>The messengers registered with the platform, by name.</summary>
public sealed partial class MessengersManager
{
    private readonly Dictionary<string, IMessenger> messengers = new();

    /// <summary>The messenger of that name; null where none is registered.</summary>
    public IMessenger this[string name]
    {
        get
        {
            if (name == null)
                return null;
            lock (this.messengers)
                return this.messengers.TryGetValue(name, out var messenger) ? messenger : null;
        }
    }

    public IMessenger Telegram => this[KnownMessengers.Telegram];

    public void Register(IMessenger messenger)
    {
        lock (this.messengers)
            this.messengers[messenger.Name] = messenger;
    }

    public void Unregister(string name)
    {
        lock (this.messengers)
            this.messengers.Remove(name);
    }
}

public sealed partial class Core
{
    private MessengersManager messengers;

    public MessengersManager Messengers => this.messengers ??= new MessengersManager();
}

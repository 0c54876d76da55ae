namespace TradingPlatform.BusinessLayer;

public sealed partial class MessengersManager
{
    /// <summary>The e-mail messenger (the notification center's "Send to email"); null where none is registered.</summary>
    public IMessenger Email => this[nameof(this.Email)];
}

namespace TradingPlatform.BusinessLayer.Licence;

public partial class LicencesManager
{
    /// <summary>Signs out of the licence server: the user and the licence rules are dropped.</summary>
    public void Disconnect()
    {
        lock (this.locker)
            this.items.Clear();
        this.CurrentUser = null;
        this.ChangeState(ConnectionState.Disconnected);
        this.LicenceRulesUpdated?.Invoke(this);
    }
}

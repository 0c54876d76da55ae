namespace TradingPlatform.BusinessLayer;

// 046's strategies manager panel: a row offers "Update" while a newer build of its strategy is listed.
public abstract partial class Strategy
{
    /// <summary>
    /// True when the registry lists this strategy's key with another type than the one this instance was created from
    /// (a newer build of its part); updating creates it anew from that type.
    /// </summary>
    public bool NewVersionAvailable
    {
        get
        {
            var info = Core.Instance.Strategies.All.FirstOrDefault(i => i.Key == this.Key);
            return info?.Type != null && info.Type != this.GetType();
        }
    }
}

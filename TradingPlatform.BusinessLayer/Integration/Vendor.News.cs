namespace TradingPlatform.BusinessLayer.Integration;

public abstract partial class Vendor
{
    /// <summary>The vendor's own news settings (sources, filters); none by default.</summary>
    public virtual IEnumerable<SettingItem> GetNewsProviderSettings(CancellationToken cancellationToken) => new List<SettingItem>();

    public virtual IEnumerable<MessageNewsHeadline> GetNews(GetNewsRequestParameters requestParameters) => new List<MessageNewsHeadline>();

    /// <summary>The article's text; a vendor without one has none.</summary>
    public virtual string GetNewsArticleContent(GetNewsArticleContentRequestParameters requestParameters) => null;

    /// <summary>New headlines are pushed (PushMessage) while subscribed; a vendor without news pushes none.</summary>
    public virtual void SubscribeNewsUpdates(SubscribeNewsRequestParameters parameters)
    {
    }

    public virtual void UnsubscribeNewsUpdates(SubscribeNewsRequestParameters parameters)
    {
    }
}

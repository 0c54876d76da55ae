namespace TradingPlatform.BusinessLayer;

/// <summary>A news request; the vendor's own news settings (GetNewsProviderSettings) come with it.</summary>
public abstract class NewsRequestParametersBase : RequestParameters
{
    public IList<SettingItem> AdditionalParameters { get; set; } = new List<SettingItem>();
}

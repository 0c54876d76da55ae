namespace TradingPlatform.BusinessLayer;

/// <summary>Settings whose current values can become the defaults of new objects of their kind.</summary>
public interface ISetAsDefault
{
    void SetAsDefault();

    /// <summary>The settings stored as the default (the template managers read them); an object that names none gives its
    /// current settings.</summary>
    System.Collections.Generic.IList<SettingItem> DefaultSetting => (this as ICustomizable)?.Settings;
}

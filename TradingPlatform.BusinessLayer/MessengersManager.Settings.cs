namespace TradingPlatform.BusinessLayer;

/// <summary>A messenger that has settings of its own (e.g. a bot token and a chat).</summary>
public interface IMessengerSettings
{
    IList<SettingItem> Settings { get; set; }
}

public sealed partial class MessengersManager
{
    /// <summary>The name of the group that holds one group per messenger.</summary>
    public const string MessengersGroupName = "Messengers";

    /// <summary>
    /// The messengers' settings as the host shows and saves them: a group "Messengers" with one group per messenger
    /// that has settings. Setting them back gives each registered messenger the group saved under its name.
    /// </summary>
    public IList<SettingItem> Settings
    {
        get
        {
            var items = new List<SettingItem>();
            lock (this.messengers)
            {
                foreach (var messenger in this.messengers.Values)
                {
                    if (messenger is IMessengerSettings withSettings)
                        items.Add(new SettingItemGroup(messenger.Name, withSettings.Settings ?? new List<SettingItem>()));
                }
            }
            return new List<SettingItem> { new SettingItemGroup(MessengersGroupName, items) };
        }
        set
        {
            if (value?.GetItemByName(MessengersGroupName)?.Value is not IList<SettingItem> groups)
                return;
            IMessenger[] all;
            lock (this.messengers)
                all = this.messengers.Values.ToArray();
            foreach (var messenger in all)
            {
                if (messenger is IMessengerSettings withSettings && groups.GetItemByName(messenger.Name)?.Value is IList<SettingItem> saved)
                    withSettings.Settings = saved;
            }
        }
    }
}

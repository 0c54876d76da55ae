/*
 * Exposes a shared SettingsHolder as an ICustomizable so that an editor can read and replace its
 * settings. Reading returns a new list of the holder's items. Writing copies only items whose keys
 * the holder already has: with a holder of {A} and input {A, B}, A is replaced and B is dropped.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomActions
{

    public class WebhookActionSettingsHandler : ICustomizable
    {
        readonly SettingsHolder SettingsHolder;

        public WebhookActionSettingsHandler(SettingsHolder settingsHolder)
        {
            this.SettingsHolder = settingsHolder;
        }

        public IList<SettingItem> Settings
        {
            get
            {
                var list = new List<SettingItem>();
                list.AddRange(this.SettingsHolder.Values);
                return list;
            }
            set
            {
                foreach (var setting in new SettingsHolder(value))
                {
                    if (this.SettingsHolder.ContainsKey(setting.Key))
                        this.SettingsHolder[setting.Key] = setting.Value;
                }
            }
        }
    }
}

/*
 * Gives typed access to a notification's title, text and image path, storing each one as an entry
 * in the underlying PluginParameters dictionary under its key, with null passed as the fallback
 * when reading.
 */
namespace TradingPlatform.PresentationLayer.Plugins
{
    public class NotificationParameters : PluginParameters
    {
        public string Title
        {
            get => this.GetValue<string>(Const.TITLE, null);
            // Add writes through the indexer, so assigning twice replaces the entry instead of
            // throwing.
            set => this.Add(Const.TITLE, value);
        }

        public string Text
        {
            get => this.GetValue<string>(Const.TEXT, null);
            set => this.Add(Const.TEXT, value);
        }

        public string Image
        {
            get => this.GetValue<string>(Const.IMAGE_PATH, null);
            set => this.Add(Const.IMAGE_PATH, value);
        }

        public NotificationParameters()
        {
        }

        public NotificationParameters(string name, object value) : base(name, value)
        {
        }
    }
}

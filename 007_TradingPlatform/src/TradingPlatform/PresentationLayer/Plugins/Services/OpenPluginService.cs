/*
 * Turns a double-click on a table plugin's row into a command that opens another plugin for that
 * row. Initialize hooks the table's MouseDown event. The handler takes the selected item and runs
 * it through the optional predicate. It then asks the optional providers for the plugin name and
 * parameters, falling back to order entry with the item as the model. Dispose unhooks the handler.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Services
{

    public class OpenPluginService : IPluginService, IDisposable
    {
        public Func<object, string> PluginNameProvider { get; set; }
        public Func<object, PluginParameters> PluginParametersProvider { get; set; }
        public Predicate<object> IsAllowedPredicate { get; set; }

        TablePlugin Plugin;

        public void Initialize(IPlugin plugin)
        {
            // Only a TablePlugin whose Table already exists is accepted; either failure throws
            // before any state is stored.
            if (plugin is not TablePlugin tablePlugin)
                throw new InvalidOperationException(plugin.Name + " is not table plugin");
            if (tablePlugin.Table is null)
                throw new InvalidOperationException("Table is not yet defined");

            this.Plugin = tablePlugin;
            this.Plugin.Table.MouseDown += this.Table_MouseDown;
        }

        private void Table_MouseDown(object sender, BusinessLayer.Native.NativeMouseEventArgs e)
        {
            // Single clicks and any click count other than 2 are ignored.
            if (e.Clicks != 2)
                return;

            var item = this.Plugin.Table.GetSelectedItems<object>(null).SingleOrDefaultOnly();
            if (item is null)
                return;

            if (this.IsAllowedPredicate is not null && !this.IsAllowedPredicate(item))
                return;

            var pluginName = this.PluginNameProvider?.Invoke(item) ?? ActionNames.orderEntry;
            var parameters = this.PluginParametersProvider?.Invoke(item) ?? new(PluginParameters.Model, item);
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = pluginName,
                Parameters = parameters
            });
        }

        public void Dispose()
        {
            // Returns early when Initialize never ran, so calling Dispose first does nothing.
            if (this.Plugin?.Table is null)
                return;

            this.Plugin.Table.MouseDown -= this.Table_MouseDown;
        }
    }
}

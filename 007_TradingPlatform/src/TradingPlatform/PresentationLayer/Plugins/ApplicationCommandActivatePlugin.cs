namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to activate a plugin.
    /// </summary>
    public class ApplicationCommandActivatePlugin : ApplicationCommand
    {
        /// <summary>
        /// Plugin has a public setter, so the command carries whatever plugin is set before it is
        /// sent; it is null by default.
        /// </summary>
        private IPlugin _plugin;

        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.ActivatePlugin"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.ActivatePlugin; } }

        /// <summary>
        /// Gets or sets the plugin to activate.
        /// </summary>
        public IPlugin Plugin
        {
            get { return _plugin; }
            set { _plugin = value; }
        }
    }
}

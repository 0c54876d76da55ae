using System;
using TradingPlatform.PresentationLayer.Renderers;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to open the plugin.
    /// </summary>
    public partial class ApplicationCommandOpenPlugin : ApplicationCommand
    {
        private string _name;
        private string _marker;
        /// <summary>
        /// Parameters and CreatePluginInitialInfo are filled in by the host after the plugin loads,
        /// so values set beforehand may be replaced.
        /// </summary>
        private PluginParameters _parameters;
        private CreatePluginInitialInfo _createPluginInitialInfo;
        /// <summary>
        /// False by default, so a new instance is created unless the caller asks to reuse an
        /// existing one.
        /// </summary>
        private bool _useExisting;
        /// <summary>
        /// Null means the application's main window is the owner.
        /// </summary>
        private IPlugin _owner;

        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.OpenPlugin"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.OpenPlugin; } }

        /// <summary>
        /// Gets or sets the name of plugin to open.
        /// </summary>
        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        /// <summary>
        /// Gets or sets a plugin ID.
        /// </summary>
        /// <remarks>This ID may be used to notify the plugins window that it is already exists.</remarks>
        public string Marker
        {
            get { return _marker; }
            set { _marker = value; }
        }
        
        /// <summary>
        /// Gets or sets parameters collection for loaded plugin. System sets this values after loading of plugin.
        /// </summary>
        public PluginParameters Parameters
        {
            get { return _parameters; }
            set { _parameters = value; }
        }
        /// <summary>
        /// Gets or sets all info about plugin creation. System sets this values after loading of plugin.
        /// </summary>
        public CreatePluginInitialInfo CreatePluginInitialInfo
        {
            get { return _createPluginInitialInfo; }
            set { _createPluginInitialInfo = value; }
        }
        /// <summary>
        /// Gets the callback delegate that will be called, when command executed.
        /// </summary>
        public Action<IPlugin> CommandCallback;

        /// <summary>
        /// Use existed instance, or create new. If existed but not loaded - loads.
        /// </summary>
        public bool UseExisting
        {
            get { return _useExisting; }
            set { _useExisting = value; }
        }

        /// <summary>
        /// Gets or sets a owner plugin.
        /// </summary>
        /// <remarks>If no owner specified then main window of the application is considered as the owner.</remarks>
        public IPlugin Owner
        {
            get { return _owner; }
            set { _owner = value; }
        }
    }
}

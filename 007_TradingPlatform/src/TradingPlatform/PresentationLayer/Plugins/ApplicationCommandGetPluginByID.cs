using System;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to get a plugin by its ID.
    /// </summary>
    public class ApplicationCommandGetPluginByID : ApplicationCommand
    {
        private string _id;

        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.GetPluginByID"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.GetPluginByID; } }

        /// <summary>
        /// The plugin id.
        /// </summary>
        public string ID
        {
            get { return _id; }
            set { _id = value; }
        }

        /// <summary>
        /// This delegate is called when we get plugin reference or a null pointer if plugin is absent.
        /// </summary>
        public Action<IPlugin> CommandCallback;

        /// <summary>
        /// Optional; null unless the sender sets it.
        /// </summary>
        private IPlugin _callerPlugin;

        /// <summary>
        /// The plugin that sends the command.
        /// </summary>
        public IPlugin CallerPlugin
        {
            get { return _callerPlugin; }
            set { _callerPlugin = value; }
        }
    }
}

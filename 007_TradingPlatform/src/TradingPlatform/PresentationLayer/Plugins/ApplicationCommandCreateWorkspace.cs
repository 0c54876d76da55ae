namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to copy the current system workspace to the new one.
    /// </summary>
    public class ApplicationCommandCreateWorkspace : ApplicationCommand
    {
        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.CreateWorkspace"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.CreateWorkspace; } }

        /// <summary>
        /// The base workspace path, e.g. "Chart/Symbol/Period" or "empty".
        /// </summary>
        public string BaseWorkspacePath { get; set; }
        
        /// <summary>
        /// The new workspace name.
        /// </summary>
        public string Name { get; set; }
    }
}

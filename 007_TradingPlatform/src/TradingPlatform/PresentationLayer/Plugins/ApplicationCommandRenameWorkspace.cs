namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to rename the current workspace.
    /// </summary>    
    public class ApplicationCommandRenameWorkspace : ApplicationCommand
    {
        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.RenameWorkspace"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.RenameWorkspace; } }
    }
}

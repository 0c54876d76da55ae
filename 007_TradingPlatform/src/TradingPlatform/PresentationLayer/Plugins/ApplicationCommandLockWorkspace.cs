namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to lock the workspace.
    /// </summary>
    public class ApplicationCommandLockWorkspace : ApplicationCommand
    {
        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.LockWorkspace"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.LockWorkspace; } }
    }
}

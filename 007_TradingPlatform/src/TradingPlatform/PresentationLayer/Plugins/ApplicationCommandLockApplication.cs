namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to lock the application.
    /// </summary>
    public class ApplicationCommandLockApplication : ApplicationCommand
    {
        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.LockApplication"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.LockApplication; } }
    }
}

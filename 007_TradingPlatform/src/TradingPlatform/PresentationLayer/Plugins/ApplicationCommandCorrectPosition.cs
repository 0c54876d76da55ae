namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to correct a position for a given plugin.
    /// </summary>
    public class ApplicationCommandCorrectPosition : ApplicationCommand
    {
        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.CorrectPosition"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.CorrectPosition; } }

        /// <summary>
        /// The plugin, for which it's needed to correct the size and position of its window.
        /// </summary>
        public IPlugin Plugin;
    }
}

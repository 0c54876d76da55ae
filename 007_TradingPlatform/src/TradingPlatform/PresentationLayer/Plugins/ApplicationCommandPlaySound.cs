using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command for plugin to play sound (use only for own plugins that have more functionality, do not repeat the standard sounds conception).
    /// </summary>
    public class ApplicationCommandPlaySound : ApplicationCommand
    {
        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.PlaySound"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.PlaySound; } }
        /// <summary>
        /// The sound name of the <see cref="ApplicationSoundContainer"/>.
        /// </summary>
        public string SoundName;
        /// <summary>
        /// The path to .wav file.
        /// </summary>
        public string SoundPath;

    }
}

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to take a STYLED screenshot of the application (ONLY WINDOW, FOR OTHER PLUGINS - USE NODE ACTIONS).
    /// </summary>
    public class ApplicationCommandMakeScreenshot : ApplicationCommand
    {
        /// <summary>
        /// Must be set to the window to capture; null by default.
        /// </summary>
        private INativeWindow _window;

        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.MakeScreenshot"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.MakeScreenshot; } }

        /// <summary>
        /// The window to take screenshot of.
        /// </summary>
        public INativeWindow Window
        {
            get { return _window; }
            set { _window = value; }
        }
    }
}

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to close to the Control Center.
    /// </summary>
    public class ApplicationCommandCloseControlCenter : ApplicationCommand
    {
        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.CloseControlCenter"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.CloseControlCenter; } }

        /// <summary>
        /// Gets or sets whether the confirmation dialog is needed or not.
        /// </summary>
        public bool CloseWithoutConfirmation { get; set; }

        /// <summary>
        /// Gets or sets whether the terminal should be restarted after Control Center close or not.
        /// </summary>
        public bool RestartAfterClose { get; set; }

        /// <summary>
        /// Gets or sets the path to folder in which terminal process located. Setting empty string will lead to default path value.
        /// </summary>
        public string ProcessFolder { get; set; } = string.Empty;

        /// <summary>
        /// Gets or sets the name of terminal process. Setting empty string will lead to default name value.
        /// </summary>
        public string ProcessName { get; set; } = string.Empty;
    }
}

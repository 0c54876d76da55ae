namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// The base abstract class of the application command. Defines basic application commands.
    /// </summary>
    public abstract class ApplicationCommand
    {
        /// <summary>
        /// Gets the type of the application command.
        /// </summary>
        public abstract ApplicationCommandType CommandType { get; }
    }
}

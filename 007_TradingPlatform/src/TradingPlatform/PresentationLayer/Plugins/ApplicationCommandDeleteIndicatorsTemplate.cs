namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to delete an indicators template.
    /// </summary>
    public class ApplicationCommandDeleteIndicatorsTemplate : ApplicationCommand
    {
        /// <summary>
        /// No name is set by default; the handler receives null unless the caller assigns one.
        /// </summary>
        private string _indicatorsTemplateName;

        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.DeleteIndicatorsTemplate"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.DeleteIndicatorsTemplate; } }

        /// <summary>
        /// The name of indicators template.
        /// </summary>
        public string IndicatorsTemplateName
        {
            get { return _indicatorsTemplateName; }
            set { _indicatorsTemplateName = value; }
        }
    }
}

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to rename an indicators template.
    /// </summary>
    public class ApplicationCommandRenameIndicatorsTemplate : ApplicationCommand
    {
        /// <summary>
        /// Holds the template name the rename applies to; null by default.
        /// </summary>
        private string _indicatorsTemplateName;

        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.RenameIndicatorsTemplate"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.RenameIndicatorsTemplate; } }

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

/*
 * Bundles the reason a plugin is being repopulated with the related Connection; the reason starts
 * as PopulateReason.Unknown and Connection stays null unless assigned.
 */
namespace TradingPlatform.PresentationLayer.Plugins
{
    using BusinessLayer;

    public class PopulateReasonPluginParameters
    {
        public PopulateReason PopulateReason
        {
            get => this._populateReason;
            set => this._populateReason = value;
        }

        public Connection Connection
        {
            get => this._connection;
            set => this._connection = value;
        }

        private PopulateReason _populateReason = PopulateReason.Unknown;
        private Connection _connection;
    }
}

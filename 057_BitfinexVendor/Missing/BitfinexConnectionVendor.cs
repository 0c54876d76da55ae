// The part's public vendor (the one the core finds by its static GetVendorMetaData), absent from the repository:
// nothing else creates the internal BitfinexMarketDataVendor. It lists one "Bitfinex" connection with the settings
// "REST URL" and "WS URL" (empty: the exchange's public hosts), creates the market-data vendor on Connect and hands
// every request and message through.
using BitfinexVendor.Misc;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace BitfinexVendor
{
    public class BitfinexConnectionVendor : Vendor
    {
        private Vendor vendor;

        public static VendorMetaData GetVendorMetaData() => new()
        {
            VendorName = Localization.VendorName,
            GetDefaultConnections = () => new List<ConnectionInfo>
            {
                CreateDefaultConnectionInfo(typeof(BitfinexConnectionVendor).Assembly, Localization.VendorName, Localization.VendorName,
                    Localization.VendorName)
            },
            GetConnectionParameters = () => new List<SettingItem>
            {
                new SettingItemString(Constants.SETTING_REST_URL, string.Empty),
                new SettingItemString(Constants.SETTING_WS_URL, string.Empty)
            }
        };

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            if (vendor != null)
                vendor.NewMessage -= onNewMessage;
            vendor = new BitfinexMarketDataVendor();
            vendor.NewMessage += onNewMessage;
            return vendor.Connect(connectRequestParameters);
        }

        public override void OnConnected(CancellationToken token) => vendor?.OnConnected(token);

        public override void Disconnect()
        {
            vendor?.Disconnect();
            base.Disconnect();
        }

        public override IList<MessageSymbol> GetSymbols(CancellationToken token) => vendor?.GetSymbols(token);

        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token) => vendor?.GetSymbolTypes(token);

        public override IList<MessageAsset> GetAssets(CancellationToken token) => vendor?.GetAssets(token);

        public override IList<MessageExchange> GetExchanges(CancellationToken token) => vendor?.GetExchanges(token);

        public override IList<MessageRule> GetRules(CancellationToken token) => vendor?.GetRules(token);

        public override void SubscribeSymbol(SubscribeQuotesParameters parameters) => vendor?.SubscribeSymbol(parameters);

        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters) => vendor?.UnSubscribeSymbol(parameters);

        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancellation) => vendor?.GetHistoryMetadata(cancellation);

        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters) => vendor?.LoadHistory(requestParameters);

        private void onNewMessage(object sender, VendorEventArgs e) => PushMessage(e.Message);
    }
}

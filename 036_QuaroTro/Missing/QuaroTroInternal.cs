// The part's absent inner vendor that QuaroTro.Connect creates and forwards every call to, written from its caller.
// In this build it composes the part's market-data vendor (QuavaBexMarketDataVendor) over the exchange client and
// passes its messages on. The trading integration it would also compose is left out (see the csproj).
using QuaroTro.API;
using QuaroTro.Connection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace QuaroTro
{
    internal class QuaroTroInternal : Vendor
    {
        private readonly QuavaBexMarketDataVendor marketData;

        internal QuaroTroInternal(Credentials credentials)
        {
            marketData = new QuavaBexMarketDataVendor(new QuavaBexClient(credentials.Vendor));
            marketData.NewMessage += (_, e) => PushMessage(e.Message);
        }

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters) => marketData.Connect(connectRequestParameters);
        public override void OnConnected(CancellationToken token) => marketData.OnConnected(token);
        public override void Disconnect() => marketData.Disconnect();
        public override PingResult Ping() => marketData.Ping();
        public override IList<MessageRule> GetRules(CancellationToken token) => marketData.GetRules(token);
        public override IList<MessageSymbol> GetSymbols(CancellationToken token) => marketData.GetSymbols(token);
        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token) => marketData.GetSymbolTypes(token);
        public override IList<MessageAsset> GetAssets(CancellationToken token) => marketData.GetAssets(token);
        public override IList<MessageExchange> GetExchanges(CancellationToken token) => marketData.GetExchanges(token);
        public override HistoryMetadata GetHistoryMetadata(CancellationToken token) => marketData.GetHistoryMetadata(token);
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters) => marketData.LoadHistory(requestParameters);
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters) => marketData.SubscribeSymbol(parameters);
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters) => marketData.UnSubscribeSymbol(parameters);
    }
}

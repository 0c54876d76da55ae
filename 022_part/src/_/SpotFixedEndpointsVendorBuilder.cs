/*
 * Sets up a spot connection whose four endpoints and ping endpoint are fixed and do not come from
 * settings. It supplies its own API key for market data and plain stream adapters for both
 * streams. Account updates come through a listen-key user-data stream.
 */
using System.Collections.Generic;
using BinanceAPI.Clients;
using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Business;
using BinanceVendor.Business;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Business;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using BinanceAPI;

namespace 낗
{
    class SpotFixedEndpointsVendorBuilder : SpotVendorBuilder
    {
        /// <summary>
        /// Overrides the key the spot market data client uses in place of the user's key.
        /// </summary>
        override private protected string DefaultApiKey => a.co.냎냹();

        public SpotFixedEndpointsVendorBuilder(IList<SettingItem> settings) : base(settings)
        {
        }

        public override 낙.VendorBuilder InitConnectionInfo()
        {
            // Builds a new connection info without calling the base step, so no endpoint setting
            // applies. The ping goes to the REST value, ConnectionType is read without a default,
            // and both keys fall back to null.
            this.connectionInfo = new 낙.BinanceConnectionInfo()
            {
                BaseMarketDataRestEndpoint = a.co.냎넉(),
                BaseTradingRestEndpoint = a.co.냎넉(),
                BaseMarketDataWssEndpoint = a.co.냎낥(),
                BaseTradingWssEndpoint = a.co.냎낥(),
                PingEndpoint = a.co.냎넉(),
                ConnectionType = this.settingItems.GetValue<string>(a.co.냧(), Vendor.CONNECTION),
                ApiKey = this.settingItems.GetValueOrDefault<string>(null, a.co.냧(), a.co.넌냉()),
                SecretKey = this.settingItems.GetValueOrDefault<string>(null, a.co.냧(), a.co.넌넆()),
            };

            return this;
        }

        public override 낙.VendorBuilder InitStreamAdapterFactories()
        {
            this.marketDataAdapterFactory = new StreamAdapterFactory(this.CreateMarketDataStreamAdapter);
            // Both factories build the same plain adapter type; the trading stream gets no secret
            // key here.
            this.tradingAdapterFactory = new StreamAdapterFactory(CreateTradingStreamAdapter);
            return this;
        }

        public override 낙.VendorBuilder InitAccountStreamProcessor()
        {
            // Needs tradingApiClient and context to exist already, so InitTradingApiClient and
            // InitContext must run first.
            this.accountStreamProcessor = new SpotListenKeyUserDataStream(this.tradingApiClient, this.context, this.tradingConfig);
            return this;
        }
        public override 낙.VendorBuilder InitExternalVendor()
        {
            // Builds no external market data vendor, so externalMarketDataVendor is not assigned
            // by this builder.
            return this;
        }

        private IStreamConnectionAdapter CreateMarketDataStreamAdapter(string endpoint)
        {
            return new BinanceStreamConnectionAdapter(endpoint, this.debugLogger, 낙.VendorConstants.SerializerSettings);
        }

        private IStreamConnectionAdapter CreateTradingStreamAdapter(string endpoint)
        {
            return new BinanceStreamConnectionAdapter(endpoint, this.debugLogger, 낙.VendorConstants.SerializerSettings);
        }
    }
}

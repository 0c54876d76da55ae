// The part's own classes under the names the built code calls them by.
global using ICryptoComTrade = CryptoComVendor.API.Interfaces.ICryptoComTrade;
global using CandleItem = CryptoComVendor.API.Objects.Common.CryptoComResponseCandlestick;
global using WsHeartBeatResponse = CryptoComVendor.API.Objects.Common.CryptoComResponseHeartbeat;
global using WsParams = 넌.SubscriptionChannels;
global using CryptoComOrderBookEntry = 넌.OrderBookEntry;
global using IExchangeVendor = CryptoComVendor.Protocol.V2.IExchangeVendor;
global using CryptoComRequest = 냶.ApiRequest;
global using CryptoComResponse = 넌.ApiResponse;
global using CryptoComAccountBalance = 냶.ExchangeAccountBalance;
global using AccountList = CryptoComVendor.API.Entities.UserInfo;
global using CryptoComMarginAccountBalance = 냶.MarginAccountBalance;
global using InstrumentsResponse = 넌.InstrumentsResponse;
global using DerivativeInstrument = 냶.Instrument;

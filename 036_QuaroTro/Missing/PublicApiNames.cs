// The plain names the vendor and the stream client give the part's market-data client (src/_/QuavaBexPublicApi.cs,
// namespace 냂; the vendor names it QuavaBexClient), its models and the delegates of src/_/IVendorWSInterface.cs.
global using QuavaBexClient = 냂.QuavaBexPublicApi;
global using QuavaBexMarketInfo = QuaroTro.API.Models.QuavaBexTicker;
global using QuavaBexCandle = QuaroTro.API.QuavaBexCandleData;
global using QuavaBexTradeHandler = 냂.ClientResultHandler;
global using QuavaBexQuoteHandler = 냂.ClientEventHandler;
global using QuavaBexOrderBookHandler = 냂.ClientMessageHandler;
global using QuavaBexMarketInfoHandler = 냂.StateChangedHandler;
global using QuavaBexMessageHandler = 냂.MessageHandler;
global using ConnectionErrorHandler = 냂.MessageHandler;
global using ChannelDataHandler = 냂.JsonMessageHandler;

namespace 냂
{
    // Parameter types of IVendorWSInterface.cs's item, data, update and event delegates; no line reads a member.
    internal class 냂냌 { }
    internal class 냂냊 { }
}

// A namespace ExchangeMessageAdapter.cs imports and no file fills (it calls no type of it).
namespace ExchangeConnectors { }

namespace 낤
{
    // Parameter types of IVendorWSInterface.cs's update and event delegates; no line reads a member.
    internal class 낤낰 { }
    internal class 낤낣 { }
}

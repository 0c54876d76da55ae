namespace GateIOVendor.API
{
    /// <summary>
    /// The instrument id of the part's models (GateIOFuturesOrder, GateIOFuturesContract; the other models' calls of it
    /// under the absent names GateIOInstrumentHelper, GateIOInstrumentList, GateIOSymbolHelper and GateIOHelper.GetSymbolInfo
    /// are pointed here): as the left-out Utils/GateIOHelper.GetSymbolId builds it, a contract's name with the hidden
    /// futures suffix, a pair as it is. The vendor's own ids are the contract's name and settle (ContractId).
    /// </summary>
    internal static class OrderProcessor
    {
        internal static string GetInstrumentId(GateIOInstrumentType instrumentType, string symbol) => instrumentType == GateIOInstrumentType.Futures ? symbol + a.ac.냎() : symbol;
    }

    /// <summary>The currency the part's GateIOTradingAccount names its account by: the exchange's code in capitals.</summary>
    internal static class GateIOHelper
    {
        internal static string NormalizedCurrency(string currency) => currency?.ToUpperInvariant();
    }
}

namespace GateIOVendor.API.REST.Models
{
    /// <summary>The base of the part's GateIOFuturesOrder; the built code reads that model itself, so it holds nothing.</summary>
    internal abstract class GateIOOrderBase
    {
    }

    /// <summary>An order of the exchange, as GateIOFuturesOrder says it is; nothing reads it through the interface.</summary>
    internal interface IGateIOOrder
    {
    }

    /// <summary>The base of the part's GateIOFuturesTrade; the built code reads that model itself, so it holds nothing.</summary>
    internal abstract class GateIOMessageBase
    {
    }
}

namespace GateIOVendor.API.Websocket.Models
{
    /// <summary>One channel request of the part's GateIOChannelRequests; nothing builds one, so it holds nothing.</summary>
    internal class GateIOChannelRequest
    {
    }
}

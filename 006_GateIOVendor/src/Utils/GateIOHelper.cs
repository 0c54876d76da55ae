/*
 * Builds the client object for live, futures or demo use, and shapes symbol strings by adding a
 * suffix or a prefix or by reading the part after a separator.
 */
using GateIOVendor.API;
using GateIOVendor.API.REST;
using TradingPlatform.BusinessLayer;
using 냎;

namespace GateIOVendor.Utils;

internal class GateIOHelper
{
    internal static 냎냷 CreateClient(string first, string second, string third, string fourth) => new 냎냷(first, second, third, fourth);
    /// <summary>
    /// Takes the same four arguments and builds the same kind of object as CreateClient.
    /// </summary>
    internal static 냎냷 CreateFuturesClient(string first, string second, string third, string fourth) => new 냎냷(first, second, third, fourth);

    /// <summary>
    /// Builds the client the same way as for live use, then sets the testnet futures websocket
    /// endpoint and marks the client as demo.
    /// </summary>
    internal static 냎냷 CreateDemoClient(string first, string second, string third, string fourth, string testNetFuturesWebsocketEndpoint)
    {
        return new 냎냷(first, second, third, fourth)
        {
            TestNetFuturesWebsoketEndpoint = testNetFuturesWebsocketEndpoint,
            IsDemo = true
        };
    }
    /// <summary>
    /// Only futures symbols get the suffix appended; any other instrument type returns the symbol
    /// unchanged.
    /// </summary>
    internal static string GetSymbolId(GateIOInstrumentType instrumentType, string symbol) => instrumentType == GateIOInstrumentType.Futures ? symbol + a.ac.냎() : symbol;

    internal static string GetSuffix(string value)
    {
        if (string.IsNullOrEmpty(value)) return string.Empty;
        // When the separator is absent, LastIndexOf gives -1, so Substring(0) returns the whole
        // value lowercased.
        var index = value.LastIndexOf(a.ac.낰());
        return value.Substring(index + 1).ToLower();
    }

    internal static string AddPrefix(string value) => a.ac.낣() + value;
}

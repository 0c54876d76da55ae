// The few names the part's derivative order models and spot order update name and the part does not hold, written
// from their callers: the number and time conversions, the stream update base.
// The spot balance entry's type (HuobiSpotBalance.Type) is the part's HuobiBalanceType.
global using HuobiBalanceType = HuobiGlobalFullVendor.API.HuobiBalanceType;
// The order book message the handlers pass (its time, asks, bids and whether it is a snapshot; the incremental depth
// FillMessage tells by its event).
global using HuobiOrderBook = HuobiGlobalFullVendor.Models.HuobiOrderBook;
// The contract models' base (HuobiGlobalSymbol) is the part's REST symbol HuobiSymbol, which has their members; the
// linear swap's base (HuobiContractSymbol) is the part's contract model HuobiGlobalDirectionSymbol; the leverage
// selector's linear swap (HuobiSwapUsdtSymbol) is the part's linear swap model.
global using HuobiGlobalSymbol = HuobiGlobalFullVendor.Protocol.REST.HuobiSymbol;
global using HuobiContractSymbol = HuobiGlobalFullVendor.API.HuobiGlobalDirectionSymbol;
global using HuobiSwapUsdtSymbol = HuobiGlobalFullVendor.Protocol.REST.HuobiSwapSymbol;
// The contract a derivative place request (PlaceOrderRequest) is for is the part's contract model.
global using ContractSymbol = HuobiGlobalFullVendor.API.HuobiGlobalDirectionSymbol;
// The spot place request's stop operator ("gte"/"lte") is the part's HuobiTriggerCondition.
global using HuobiStopOperator = HuobiGlobalFullVendor.API.HuobiTriggerCondition;
using System.Globalization;
using HuobiGlobalFullVendor.API;
using Newtonsoft.Json;

namespace HuobiGlobalFullVendor.API
{
    internal static class FormatHelper
    {
        /// <summary>A number as the exchange takes it in a request: invariant, in full.</summary>
        internal static string FormatNumber(double value) => value.ToString(CultureInfo.InvariantCulture);
    }

    internal static class TimeHelper
    {
        /// <summary>A time in Unix milliseconds as UTC; none when none was sent.</summary>
        internal static DateTime? ToDateTime(long? milliseconds) =>
            milliseconds == null ? null : DateTimeOffset.FromUnixTimeMilliseconds(milliseconds.Value).UtcDateTime;
    }
}

namespace 낰
{
    internal static class HuobiConverter
    {
        /// <summary>A stream update's time (Unix milliseconds) as UTC.</summary>
        internal static DateTime? 낿(long? milliseconds) => TimeHelper.ToDateTime(milliseconds);
    }
}

namespace 낣
{
    /// <summary>What every event of the spot private order stream carries: its kind and the order's type.</summary>
    internal class HuobiOrderEventBase
    {
        [JsonProperty("eventType")]
        public string EventType { get; set; }

        [JsonProperty("orderType")]
        public HuobiSpotOrderType Type { get; set; }
    }
}

// The bases and types the left-out request, message and settings classes name and no file holds, written from them:
// they name no member of these, so these hold none.
namespace HuobiGlobalFullVendor.Settings
{
    internal abstract class ConnectionSettingsBase
    {
    }
}

namespace HuobiGlobal.Messages
{
    internal abstract class HuobiGlobalMessage
    {
    }
}

namespace 낣
{
    internal class 낣낿
    {
    }

    internal class HuobiWssRequest
    {
    }

    internal class HuobiQuoteBase
    {
    }

    internal class HuobiRateLimits
    {
    }

    internal class HuobiKline
    {
    }

    internal interface IHuobiTradeInfo
    {
        string AccountId { get; }
    }
}

namespace 낰
{
    internal class HuobiTradeTick
    {
    }
}

namespace HuobiGlobalFullVendor.API
{
    /// <summary>A contract's leverage: its current rate and the rates it allows (the leverage selector's items).</summary>
    internal interface HuobiGlobalDirectionMode
    {
        int LeverageRate { get; }
        int[] AvailableLeverageRates { get; }
    }

    /// <summary>
    /// The kind of a contract model: the contract models (HuobiGlobalSymbol.cs) and the REST symbol models
    /// (Protocol/REST) name their kinds under these names.
    /// </summary>
    internal enum HuobiGlobalSymbolType
    {
        Spot,
        Derivative,
        Swap,
        Futures,
        CoinSwapContractSymbol,
        UsdtSwapContractSymbol,
        UsdtFuturesSymbol
    }

    /// <summary>What the contract models implement; nothing reads them through it.</summary>
    internal interface IHuobiGlobalSymbol
    {
    }
}

namespace HuobiGlobalFullVendor.Protocol.REST
{
    /// <summary>The REST symbol models' root; nothing reads them through it.</summary>
    internal abstract class HuobiBaseSymbol
    {
    }

    /// <summary>What the linear swap model implements; nothing reads it through it.</summary>
    internal interface IHuobiSwapSymbol
    {
    }
}

namespace HuobiGlobalFullVendor.Protocol.REST
{
    /// <summary>The spot symbol's fee (set after parsing by the left-out spot vendor); nothing reads it here.</summary>
    internal class HuobiFee
    {
    }
}

namespace HuobiGlobalFullVendor.Models
{
    /// <summary>The REST reply envelope's root and the socket requests' root (Models/HuobiModels.cs); nothing reads them through it.</summary>
    internal abstract class HuobiResponseBase
    {
    }

    internal abstract class HuobiSocketRequest
    {
    }
}

// The namespace the spot symbol model imports; nothing of it is used.
namespace Utils
{
}

namespace HuobiGlobalFullVendor.API
{
    internal static class HuobiExtensions
    {
        /// <summary>A number as the spot place request sends it (text, invariant, in full).</summary>
        internal static string ToHuobiString(double value) => FormatHelper.FormatNumber(value);
    }
}

namespace HuobiGlobalFullVendor.Misc
{
    /// <summary>The symbol names' parts the REST symbol model joins: hidden strings (absent), markers of their names.</summary>
    internal static class Vars
    {
        internal static class Prefixes
        {
            internal static string _USDT() => "{_USDT}";
            internal static string _CoinSwap() => "{_CoinSwap}";
            internal static string _Swap() => "{_Swap}";
            internal static string _Futures() => "{_Futures}";
            internal static string _UnderScore() => "{_UnderScore}";
        }

        internal static class CurrencyPair
        {
            internal static string Divider => "{Divider}";
        }
    }
}

// The few names the part's derivative order models and spot order update name and the part does not hold, written
// from their callers: the contract a place request is for, the number and time conversions, the stream update base.
// The spot balance entry's type (낰냓.Type) is the part's HuobiBalanceType under its hidden name.
global using 낰낞 = HuobiGlobalFullVendor.API.HuobiBalanceType;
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

namespace HuobiGlobalFullVendor.Derivatives
{
    /// <summary>The contract a derivative place request (PlaceOrderRequest) is for.</summary>
    internal sealed class ContractSymbol
    {
        public string ContractCode { get; init; }
    }
}

namespace 낰
{
    internal static class 낰냗
    {
        /// <summary>A stream update's time (Unix milliseconds) as UTC.</summary>
        internal static DateTime? 낿(long? milliseconds) => TimeHelper.ToDateTime(milliseconds);
    }
}

namespace 낣
{
    /// <summary>What every event of the spot private order stream carries: its kind and the order's type.</summary>
    internal class 낣냶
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

    internal class 낣냯
    {
    }

    internal class 낣냬
    {
    }

    internal class 낣낭
    {
    }

    internal class 낣넎
    {
    }

    internal class 낣낒
    {
    }

    internal interface 낣낰
    {
        string AccountId { get; }
    }
}

namespace 낰
{
    internal class 낰냲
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

    /// <summary>A linear swap's leverage in both margin modes: isolated (the base's) and cross.</summary>
    internal class HuobiSwapUsdtSymbol : HuobiGlobalDirectionMode
    {
        public int LeverageRate { get; set; }
        public int[] AvailableLeverageRates { get; set; }
        public int CrossLeverageRate { get; set; }
        public int[] AvailableCrossLeverageRates { get; set; }
    }
}

/*
 * Deserialized account-info payload that turns the numeric unifiedMarginStatus and the marginMode
 * string into enums. AccountType maps the status code, and IsUTAV1, IsUTAV2 and IsClassic are all
 * derived from it, so at most one of the three flags is true. MarginMode maps the string again on
 * every read.
 */
using System.Text.Json.Serialization;

namespace BybitV5API.API.Models;

public class BybitAccountInfo
{
    [JsonPropertyName("unifiedMarginStatus")]
    public int status;

    [JsonPropertyName("marginMode")]
    public string marginMode;

    public BybitUnifiedMarginStatus AccountType
    {
        get
        {
            // Only codes 3 to 6 select a UTA variant; anything else, including 0 when the field
            // was absent, falls to Classic, e.g. 5 gives UnifiedTradingAccountV2.
            var accountType = status switch
            {
                3 => BybitUnifiedMarginStatus.UnifiedTradingAccountV1,
                4 => BybitUnifiedMarginStatus.UnifiedTradingAccountV1Pro,
                5 => BybitUnifiedMarginStatus.UnifiedTradingAccountV2,
                6 => BybitUnifiedMarginStatus.UnifiedTradingAccountV2Pro,
                _  => BybitUnifiedMarginStatus.Classic,
            };
            
            return accountType;
        }
    }

    public BybitUnifiedMarginMode
        MarginMode {
        get {
            // Only these three strings are matched; any other value, null included, makes the
            // switch expression throw SwitchExpressionException when the property is read.
            BybitUnifiedMarginMode MarginMode = marginMode switch {
                "REGULAR_MARGIN" => BybitUnifiedMarginMode.Regular,
                "PORTFOLIO_MARGIN" => BybitUnifiedMarginMode.Portfolio,
                "ISOLATED_MARGIN" => BybitUnifiedMarginMode.Isolated,
            };
            return MarginMode;
        }
    }

    public bool IsUTAV2 => AccountType == BybitUnifiedMarginStatus.UnifiedTradingAccountV2 ||
                           AccountType == BybitUnifiedMarginStatus.UnifiedTradingAccountV2Pro;

    public bool IsUTAV1 => AccountType == BybitUnifiedMarginStatus.UnifiedTradingAccountV1 ||
                           AccountType == BybitUnifiedMarginStatus.UnifiedTradingAccountV1Pro;

    public bool IsClassic => AccountType == BybitUnifiedMarginStatus.Classic;
}

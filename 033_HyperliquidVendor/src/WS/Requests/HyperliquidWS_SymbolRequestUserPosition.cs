/*
 * Constructs an action that carries a type value, a nonce, a cross flag and an asset id. It signs
 * the action for the user with the current UTC time in milliseconds and stores the action, that
 * time and the signing result as Payload for ToJson.
 */
namespace HyperliquidVendor.WS.Requests;

using TradingPlatform.BusinessLayer;

internal class HyperliquidWS_SymbolRequestUserPosition : HyperliquidWS_ActionRequest
{
    #region Properties

    protected override int BaseRateWeight => 1;

    #endregion

    #region Constructors

    public HyperliquidWS_SymbolRequestUserPosition(string user, int nonce, int assetId, bool isCross)
    {
        var action = new Dictionary<string, object>()
            {
                { a.m.낻(), a.m.낒냪() },
                { a.m.낒냟(), nonce },
                { a.m.낒넑(), isCross },
                { a.m.낒낵(), assetId },
            };
        // The nonce here is an int, while the timestamp is a Unix millisecond long; both go into
        // the payload unchanged.
        var timestamp = new DateTimeOffset(Core.Instance.TimeUtils.DateTimeUtcNow).ToUnixTimeMilliseconds();
        var typedJson = Converters.AccountSign.SignUserSignedAction(user, action, timestamp, null);
        Payload = new Dictionary<string, object>
        {
            { a.m.낒냋(), action },
            { a.m.낒낟(),timestamp },
            { a.m.낒냆(), typedJson  },
        };
    }

    #endregion
}

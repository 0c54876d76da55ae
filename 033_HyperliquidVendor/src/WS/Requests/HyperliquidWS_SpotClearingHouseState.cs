/*
 * Builds an action payload in its constructor. It wraps the vault address and nonce in one
 * dictionary and nests that in an action with a type value. It then passes the action, the user
 * and the current UTC time to Converters.AccountSign.SignUserSignedAction. The action, the
 * timestamp and that call's result are stored as Payload, which ToJson writes.
 */
namespace HyperliquidVendor.WS.Requests;

using TradingPlatform.BusinessLayer;

internal class HyperliquidWS_SpotClearingHouseState : HyperliquidWS_ActionRequest
{
    #region Properties

    protected override int BaseRateWeight => 1;

    #endregion

    #region Constructors

    public HyperliquidWS_SpotClearingHouseState(string user, long nonce, int vaultAddress)
    {
        object vault = new Dictionary<string, object>() { { a.m.냨(), vaultAddress }, { a.m.낒냴(), nonce } };
        var phantomAgentValue = new Dictionary<string, object>()
        {
            { a.m.낻(), a.m.낒냖() },
            { a.m.낒냄(), new object[] { vault } },
        };
        // The time is read once, in Unix milliseconds, and that same value is both passed to
        // signing and sent, so the two always match.
        var timestamp = new DateTimeOffset(Core.Instance.TimeUtils.DateTimeUtcNow).ToUnixTimeMilliseconds();
        var typedJson = Converters.AccountSign.SignUserSignedAction(user, phantomAgentValue, timestamp, null);
        Payload = new Dictionary<string, object>
        {
            { a.m.낒냋(), phantomAgentValue },
            { a.m.낒낟(), timestamp },
            { a.m.낒냆(), typedJson },
        };
    }

    #endregion
}

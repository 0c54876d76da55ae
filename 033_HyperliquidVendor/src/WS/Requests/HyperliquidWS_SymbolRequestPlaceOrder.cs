/*
 * Assembles an order action in the constructor and stores it as the Payload that ToJson writes,
 * together with its timestamp and the result of Converters.AccountSign.SignUserSignedAction. The
 * tif string sits two dictionaries deep inside the order's type value. The order sits in a
 * one-element array inside the action, which also carries the nonce and a fixed type value.
 */
namespace HyperliquidVendor.WS.Requests;

using TradingPlatform.BusinessLayer;

internal class HyperliquidWS_SymbolRequestPlaceOrder : HyperliquidWS_ActionRequest
{
    #region Properties

    protected override int BaseRateWeight => 1;

    #endregion

    #region Constructors

    public HyperliquidWS_SymbolRequestPlaceOrder(string user,
        long nonce,
        int vaultAddress,
        bool isBuy,
        string sz,
        string limitPx,
        string tif,
        string orderType,
        bool isReduceOnly = false)
    {
        object orderTpyeValue = new Dictionary<string, object>() { { a.m.낒냘(), tif } };

        object orderTypeValue = new Dictionary<string, object>()
        {
            { a.m.낒날(), orderTpyeValue },
        };
        // Size and limit price go into the order as the caller's strings, unchanged, beside the
        // vault address, side and reduce-only flag.
        var order = new Dictionary<string, object>
        {
            { a.m.냨(), vaultAddress },
            { a.m.냺(), isBuy },
            { a.m.낒남(), sz },
            { a.m.냳(), limitPx },
            { a.m.냦(), isReduceOnly },
            { a.m.낒낺(), orderTypeValue },
        };
        var action = new Dictionary<string, object>()
            {
                { a.m.낻(), a.m.낒낚() },
                { a.m.냜(), nonce },
                { a.m.낒냸(), new[] { order } },
            };
        // The timestamp is read once, so the value passed to signing and the value sent are the
        // same.
        var timestamp = new DateTimeOffset(Core.Instance.TimeUtils.DateTimeUtcNow).ToUnixTimeMilliseconds();
        var typedJson = Converters.AccountSign.SignUserSignedAction(user, action, timestamp, null);
        Payload = new Dictionary<string, object>
        {
            { a.m.낒냋(), action },
            { a.m.낒낟(),timestamp },
            { a.m.낒냆(), typedJson },
        };
    }

    #endregion
}

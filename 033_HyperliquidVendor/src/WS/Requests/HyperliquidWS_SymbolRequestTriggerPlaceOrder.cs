/*
 * Builds an order action whose type dictionary depends on validity. Two validity values nest the
 * tif string as in a plain order. Two others add an isTp flag, the trigger price, and a value
 * chosen by side. The order sits in a one-element array inside the action, which is signed with
 * the current time and stored, along with that time and the signing result, as Payload.
 */
namespace HyperliquidVendor.WS.Requests;

using TradingPlatform.BusinessLayer;

internal class HyperliquidWS_SymbolRequestTriggerPlaceOrder : HyperliquidWS_ActionRequest
{
    #region Properties

    protected override int BaseRateWeight => 1;
    /// <summary>
    /// The weight is 1 plus the summed weight divided by 40 as integers. For example,
    /// AdditionalRateWeight 79 gives (1 + 79) / 40 = 2, so 3, and AdditionalRateWeight 0 gives 1.
    /// </summary>
    public override int RateWeight => 1 + (int)Math.Floor((decimal)((BaseRateWeight + AdditionalRateWeight) / 40));

    #endregion

    #region Constructors

    public HyperliquidWS_SymbolRequestTriggerPlaceOrder(string user,
        int vaultAddress,
        string validity,
        bool isBuy,
        string sz,
        string triggerPx,
        string limitPx,
        string tif,
        string orderType,
        bool isReduceOnly = false)
    {
        var odertTypeValue = new Dictionary<string, object>() { { a.m.낒냘(), tif } };
        var orderTypeValue = new Dictionary<string, object>();

        // Any validity matching none of the four values adds nothing, so the order type stays an
        // empty dictionary.
        if (validity == a.m.너() || validity == a.m.난())
            orderTypeValue.Add(a.m.낒날(), odertTypeValue);
        else if (validity == a.m.냣() || validity == a.m.넎())
        {
            // isTp is true only for the first of the two trigger validity values.
            var isTp = validity == a.m.냣();
            orderTypeValue.Add(
                a.m.낒낸(),
                new Dictionary<string, object>()
                {
                    [a.m.낒낦()] = isTp,
                    [a.m.낒낽()] = triggerPx,
                    [a.m.낒냵()] = isBuy ? a.m.낒냇() : a.m.낒냚(),
                });
        }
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
                { a.m.낻(), a.m.낒넁() },
                { a.m.낒냸(), new[] { order } },
                { a.m.낒넏(), a.m.낒냧() },
            };
        // The timestamp is read once, so the signed value and the sent value match.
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

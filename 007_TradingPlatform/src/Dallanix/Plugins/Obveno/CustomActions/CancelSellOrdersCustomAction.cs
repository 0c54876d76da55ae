/*
 * Cancels sell-side orders as a custom action. Invoke(Symbol) limits the cancel to the single
 * instrument the base class passes in, while Invoke() cancels sell orders across all symbols. Both
 * paths hand the cancel call to the thread pool, return at once, and tag the request with the
 * SendingSource value.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Controls;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using CustomActionType = TradingPlatform.PresentationLayer.Plugins.CustomActions.CustomActionType;

namespace Dallanix.Plugins.Obveno.CustomActions;

internal class CancelSellOrdersCustomAction : CustomActionBase
{
    public CancelSellOrdersCustomAction(ICustomActionContext context)
        : base(context)
    {
    }

    private CancelSellOrdersCustomAction(CancelSellOrdersCustomAction original)
        : base(original)
    {
    }

    public override CustomActionType Type => CustomActionType.CancelSellOrders;

    protected override void Invoke(Symbol symbol)
    {
        // The task and the AdvancedTradingOperationResult it returns are discarded, so this method
        // neither waits for the outcome nor inspects it.
        _ = Task.Run(() =>
        {
            return Core.Instance.AdvancedTradingOperations.CancelOrders(symbol, Side.Sell, SendingSource);
        });
    }

    protected override void Invoke()
    {
        _ = Task.Run(Action);
    }

    public override object Clone()
    {
        return new CancelSellOrdersCustomAction(this);
    }

    public static new IList<SettingItem> DefaultSettings
    {
        get
        {
            IList<SettingItem> defaultSettings = CustomActionBase.DefaultSettings;
            // Adds this action's own sending-source integer to the inherited defaults, which
            // already hold the filter type and the selected symbol.
            defaultSettings.Add(new SettingItemInteger(Strings.SendingSource, 13, 0));
            return defaultSettings;
        }
    }

    private AdvancedTradingOperationResult Action()
    {
        return Core.Instance.AdvancedTradingOperations.CancelOrders(Side.Sell, SendingSource);
    }
}

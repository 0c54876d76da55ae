/*
 * Cancels stop orders as a custom action. Invoke(Symbol) confines the cancel to the one instrument
 * chosen through the inherited filter, while Invoke() cancels stop orders on every symbol. Each
 * call runs on the thread pool and carries the SendingSource value.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Controls;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using CustomActionType = TradingPlatform.PresentationLayer.Plugins.CustomActions.CustomActionType;

namespace Dallanix.Plugins.Obveno.CustomActions;

internal class CancelStopOrdersCustomAction : CustomActionBase
{
    public CancelStopOrdersCustomAction(ICustomActionContext context)
        : base(context)
    {
    }

    private CancelStopOrdersCustomAction(CancelStopOrdersCustomAction original)
        : base(original)
    {
    }

    public override CustomActionType Type => CustomActionType.CancelStopOrders;

    protected override void Invoke(Symbol symbol)
    {
        // OrderTypeBehavior.Stop selects which orders go. The task and its result are dropped, so
        // this method does not wait for the outcome or check it.
        _ = Task.Run(() =>
        {
            return Core.Instance.AdvancedTradingOperations.CancelOrders(symbol, OrderTypeBehavior.Stop, SendingSource);
        });
    }

    protected override void Invoke()
    {
        _ = Task.Run(Action);
    }

    public override object Clone()
    {
        return new CancelStopOrdersCustomAction(this);
    }

    public static new IList<SettingItem> DefaultSettings
    {
        get
        {
            IList<SettingItem> defaultSettings = CustomActionBase.DefaultSettings;
            // Adds a sending-source integer that differs from the sell-cancel action's value to
            // the inherited filter-type and symbol defaults.
            defaultSettings.Add(new SettingItemInteger(Strings.SendingSource, 15, 0));
            return defaultSettings;
        }
    }

    private AdvancedTradingOperationResult Action()
    {
        return Core.Instance.AdvancedTradingOperations.CancelOrders(OrderTypeBehavior.Stop, SendingSource);
    }
}

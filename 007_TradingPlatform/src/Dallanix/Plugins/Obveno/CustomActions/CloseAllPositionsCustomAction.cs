/*
 * Closes open positions as a custom action. It closes them for one instrument through
 * Invoke(Symbol) or for every symbol through Invoke(), depending on the filter the base class
 * applies. The work runs on the thread pool, and each operation result is passed to NotifyFailure
 * instead of being returned.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Controls;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using CustomActionType = TradingPlatform.PresentationLayer.Plugins.CustomActions.CustomActionType;

namespace Dallanix.Plugins.Obveno.CustomActions;

internal class CloseAllPositionsCustomAction : CustomActionBase
{
    public CloseAllPositionsCustomAction(ICustomActionContext context)
        : base(context)
    {
    }

    private CloseAllPositionsCustomAction(CloseAllPositionsCustomAction original)
        : base(original)
    {
    }

    public override CustomActionType Type => CustomActionType.CloseAllPositions;

    protected override void Invoke(Symbol symbol)
    {
        // The delegate returns nothing, so Task.Run receives an Action. The operation result is
        // consumed by NotifyFailure inside the task, not by the caller.
        _ = Task.Run(delegate
        {
            Core.Instance.AdvancedTradingOperations.ClosePositions(symbol, SendingSource).NotifyFailure();
        });
    }

    protected override void Invoke()
    {
        _ = Task.Run(Action);
    }

    public override object Clone()
    {
        return new CloseAllPositionsCustomAction(this);
    }

    public static new IList<SettingItem> DefaultSettings
    {
        get
        {
            IList<SettingItem> defaultSettings = CustomActionBase.DefaultSettings;
            // Appends this class's sending-source integer to the base defaults, following the same
            // pattern as every sibling action.
            defaultSettings.Add(new SettingItemInteger(Strings.SendingSource, 16, 0));
            return defaultSettings;
        }
    }

    private void Action()
    {
        Core.Instance.AdvancedTradingOperations.ClosePositions(SendingSource).NotifyFailure();
    }
}

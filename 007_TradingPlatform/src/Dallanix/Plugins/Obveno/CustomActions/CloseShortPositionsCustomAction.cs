/*
 * Closes positions on the Side.Sell side, either for one instrument or across all symbols, as the
 * inherited filter type decides. Work runs on the thread pool. Failures are surfaced through
 * NotifyFailure rather than returned to the caller.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Controls;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;

namespace Dallanix.Plugins.Obveno.CustomActions;

internal class CloseShortPositionsCustomAction : CustomActionBase
{
    public override CustomActionType Type => CustomActionType.CloseShortPositions;

    public CloseShortPositionsCustomAction(ICustomActionContext context)
        : base(context)
    {
    }

    private CloseShortPositionsCustomAction(CloseShortPositionsCustomAction original)
        : base(original)
    {
    }

    protected override void Invoke(Symbol symbol)
    {
        _ = Task.Run(delegate
        {
            // Side.Sell selects the positions to close, which mirrors the Side.Buy used by
            // CloseLongPositionsCustomAction.
            Core.Instance.AdvancedTradingOperations.ClosePositions(symbol, Side.Sell, SendingSource).NotifyFailure();
        });
    }

    protected override void Invoke()
    {
        _ = Task.Run(Action);
    }

    public override object Clone()
    {
        return new CloseShortPositionsCustomAction(this);
    }

    public static new IList<SettingItem> DefaultSettings
    {
        get
        {
            IList<SettingItem> defaultSettings = CustomActionBase.DefaultSettings;
            // Appends this class's sending-source integer to the inherited filter and symbol
            // defaults.
            defaultSettings.Add(new SettingItemInteger(Strings.SendingSource, 21, 0));
            return defaultSettings;
        }
    }

    private void Action()
    {
        Core.Instance.AdvancedTradingOperations.ClosePositions(Side.Sell, SendingSource).NotifyFailure();
    }
}

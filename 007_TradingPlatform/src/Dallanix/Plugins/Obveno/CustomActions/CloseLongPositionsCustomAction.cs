/*
 * Closes positions on the Side.Buy side. The close is scoped to one symbol or to all symbols
 * according to the inherited filter type. Both paths run asynchronously and pass the operation
 * result to NotifyFailure.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Controls;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;

namespace Dallanix.Plugins.Obveno.CustomActions;

internal class CloseLongPositionsCustomAction : CustomActionBase
{
    public override CustomActionType Type => CustomActionType.CloseLongPositions;

    public CloseLongPositionsCustomAction(ICustomActionContext context)
        : base(context)
    {
    }

    private CloseLongPositionsCustomAction(CloseLongPositionsCustomAction original)
        : base(original)
    {
    }

    protected override void Invoke(Symbol symbol)
    {
        _ = Task.Run(delegate
        {
            // Side.Buy selects the positions to close. CloseShortPositionsCustomAction has the
            // same shape but uses Side.Sell.
            Core.Instance.AdvancedTradingOperations.ClosePositions(symbol, Side.Buy, SendingSource).NotifyFailure();
        });
    }

    /// <summary>
    /// The base calls this overload when the filter is Universal. The instrument the base received
    /// is then not used at all.
    /// </summary>
    protected override void Invoke()
    {
        _ = Task.Run(Action);
    }

    public override object Clone()
    {
        return new CloseLongPositionsCustomAction(this);
    }

    public static new IList<SettingItem> DefaultSettings
    {
        get
        {
            IList<SettingItem> defaultSettings = CustomActionBase.DefaultSettings;
            // Each action class appends a different sending-source number to the inherited
            // defaults. This one adds 20.
            defaultSettings.Add(new SettingItemInteger(Strings.SendingSource, 20, 0));
            return defaultSettings;
        }
    }

    private void Action()
    {
        Core.Instance.AdvancedTradingOperations.ClosePositions(Side.Buy, SendingSource).NotifyFailure();
    }
}

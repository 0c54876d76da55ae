/*
 * Closes positions through the platform's CloseNegativePositions operation, for one instrument or
 * across all symbols. The base class filter picks the branch. The call runs on the thread pool,
 * and NotifyFailure handles the returned result.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Controls;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;

namespace Dallanix.Plugins.Obveno.CustomActions;

internal class CloseNegativePositionsCustomAction : CustomActionBase
{
    public CloseNegativePositionsCustomAction(ICustomActionContext context)
        : base(context)
    {
    }

    private CloseNegativePositionsCustomAction(CloseNegativePositionsCustomAction original)
        : base(original)
    {
    }

    public override CustomActionType Type => CustomActionType.CloseNegativePositions;

    protected override void Invoke(Symbol symbol)
    {
        // The symbol arrives from the base InvokeAction and is passed on with no null check here.
        _ = Task.Run(delegate
        {
            Core.Instance.AdvancedTradingOperations.CloseNegativePositions(symbol, SendingSource).NotifyFailure();
        });
    }

    protected override void Invoke()
    {
        // Used for the Universal filter. The private Action helper below makes the same call
        // without a symbol.
        _ = Task.Run(Action);
    }

    public override object Clone()
    {
        return new CloseNegativePositionsCustomAction(this);
    }

    public static new IList<SettingItem> DefaultSettings
    {
        get
        {
            IList<SettingItem> defaultSettings = CustomActionBase.DefaultSettings;
            // Base defaults plus this class's sending-source integer.
            defaultSettings.Add(new SettingItemInteger(Strings.SendingSource, 18, 0));
            return defaultSettings;
        }
    }

    private void Action()
    {
        Core.Instance.AdvancedTradingOperations.CloseNegativePositions(SendingSource).NotifyFailure();
    }
}

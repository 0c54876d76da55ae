/*
 * Closes positions through the platform's ClosePositivePositions operation. It runs either for the
 * single instrument the base passes in or for all symbols when the filter is Universal. Both paths
 * run on the thread pool, are tagged with SendingSource, and route the result through
 * NotifyFailure.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Controls;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;

namespace Dallanix.Plugins.Obveno.CustomActions;

internal class ClosePositivePositionsCustomAction : CustomActionBase
{
    public override CustomActionType Type => CustomActionType.ClosePositivePositions;

    public ClosePositivePositionsCustomAction(ICustomActionContext context)
        : base(context)
    {
    }

    private ClosePositivePositionsCustomAction(ClosePositivePositionsCustomAction original)
        : base(original)
    {
    }

    protected override void Invoke(Symbol symbol)
    {
        _ = Task.Run(delegate
        {
            // The call runs asynchronously, so the base InvokeAction returns before any position
            // is closed.
            Core.Instance.AdvancedTradingOperations.ClosePositivePositions(symbol, SendingSource).NotifyFailure();
        });
    }

    protected override void Invoke()
    {
        _ = Task.Run(Action);
    }

    public override object Clone()
    {
        return new ClosePositivePositionsCustomAction(this);
    }

    public static new IList<SettingItem> DefaultSettings
    {
        get
        {
            IList<SettingItem> defaultSettings = CustomActionBase.DefaultSettings;
            // Base defaults plus a sending-source integer distinct from the negative-positions
            // action.
            defaultSettings.Add(new SettingItemInteger(Strings.SendingSource, 19, 0));
            return defaultSettings;
        }
    }

    private void Action()
    {
        Core.Instance.AdvancedTradingOperations.ClosePositivePositions(SendingSource).NotifyFailure();
    }
}

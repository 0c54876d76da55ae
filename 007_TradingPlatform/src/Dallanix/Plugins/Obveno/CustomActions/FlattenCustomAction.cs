/*
 * Runs the platform's Flatten operation as a custom action. Invoke(Symbol) scopes it to one
 * instrument and Invoke() applies it to all symbols, as the base filter decides. Both run as
 * discarded thread-pool tasks tagged with SendingSource.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Controls;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using CustomActionType = TradingPlatform.PresentationLayer.Plugins.CustomActions.CustomActionType;

namespace Dallanix.Plugins.Obveno.CustomActions;

internal class FlattenCustomAction : CustomActionBase
{
    public override CustomActionType Type => CustomActionType.Flatten;

    public FlattenCustomAction(ICustomActionContext context)
        : base(context)
    {
    }

    private FlattenCustomAction(FlattenCustomAction original)
        : base(original)
    {
    }

    protected override void Invoke(Symbol symbol)
    {
        _ = Task.Run(() =>
        {
            // As in the cancel actions, the AdvancedTradingOperationResult goes into the discarded
            // task and is not examined.
            return Core.Instance.AdvancedTradingOperations.Flatten(symbol, SendingSource);
        });
    }

    protected override void Invoke()
    {
        _ = Task.Run(Action);
    }

    public override object Clone()
    {
        return new FlattenCustomAction(this);
    }

    public static new IList<SettingItem> DefaultSettings
    {
        get
        {
            IList<SettingItem> defaultSettings = CustomActionBase.DefaultSettings;
            // Base defaults plus this class's sending-source integer.
            defaultSettings.Add(new SettingItemInteger(Strings.SendingSource, 17, 0));
            return defaultSettings;
        }
    }

    private AdvancedTradingOperationResult Action()
    {
        return Core.Instance.AdvancedTradingOperations.Flatten(SendingSource);
    }
}

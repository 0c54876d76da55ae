/*
 * Closes positions for one instrument or for all symbols, following the inherited filter type.
 * Unlike the sibling close actions, both paths tag the request with the fixed
 * Strings.ClosePositionBySymbolSendingSource instead of the SendingSource property. Both also
 * report failures through NotifyFailure on a thread-pool task.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Controls;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;

namespace Dallanix.Plugins.Obveno.CustomActions;

internal class ClosePositionBySymbolCustomAction : CustomActionBase
{
    public override CustomActionType Type => CustomActionType.ClosePositionBySymbol;

    public ClosePositionBySymbolCustomAction(ICustomActionContext context)
        : base(context)
    {
    }

    private ClosePositionBySymbolCustomAction(ClosePositionBySymbolCustomAction original)
        : base(original)
    {
    }

    protected override void Invoke(Symbol symbol)
    {
        _ = Task.Run(delegate
        {
            // The request is tagged with the constant from Strings, so a SendingSource value
            // stored in settings does not change what this call sends.
            Core.Instance.AdvancedTradingOperations.ClosePositions(symbol, Strings.ClosePositionBySymbolSendingSource).NotifyFailure();
        });
    }

    protected override void Invoke()
    {
        // There is no private Action helper here. The universal path inlines the same close call
        // without a symbol.
        _ = Task.Run(delegate
        {
            Core.Instance.AdvancedTradingOperations.ClosePositions(Strings.ClosePositionBySymbolSendingSource).NotifyFailure();
        });
    }

    public override object Clone()
    {
        return new ClosePositionBySymbolCustomAction(this);
    }

    public static new IList<SettingItem> DefaultSettings
    {
        get
        {
            IList<SettingItem> defaultSettings = CustomActionBase.DefaultSettings;
            // Base defaults plus this class's sending-source integer. The Invoke paths above read
            // Strings.ClosePositionBySymbolSendingSource instead.
            defaultSettings.Add(new SettingItemInteger(Strings.SendingSource, 24, 0));
            return defaultSettings;
        }
    }
}

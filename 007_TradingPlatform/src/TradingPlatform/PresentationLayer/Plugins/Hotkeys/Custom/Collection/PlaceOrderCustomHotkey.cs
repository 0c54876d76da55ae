/*
 * Runs the place-order hotkey with the order prepared in the hotkey's order entry model. Once the
 * order has a symbol and an account, placement runs on a background task. It goes through the
 * chosen placing strategy after a licence check, or directly through Core when no strategy is
 * chosen. Failed results are shown as trading errors, and exceptions are logged.
 */
using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Modules;
using TradingPlatform.BusinessLayer.Utils.Extensions;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;

public sealed class PlaceOrderCustomHotkey : CustomHotkey
{
    private readonly PlaceOrderCustomHotkeyInformation _hotkeyInfo;

    public PlaceOrderCustomHotkey(PlaceOrderCustomHotkeyInformation hotkeyInfo) : base(hotkeyInfo)
    {
        _hotkeyInfo = hotkeyInfo;
    }

    protected override void InvokeCustomAction(object sender)
    {
        // Any missing link in the chain yields null, and an order that is not a
        // PlaceOrderRequestParameters is treated as missing.
        PlaceOrderRequestParameters orderParameters = _hotkeyInfo?.OrderEntryModel?.OrderParameters as PlaceOrderRequestParameters;
        OrderEntryPlacingStrategyParameters placingStrategyParams = _hotkeyInfo?.OrderEntryModel?.PlacingStrategyParameters;
        IList<SettingItem> settings = _hotkeyInfo?.OrderEntryModel?.PlacingStrategyParameters?.PlacingStrategySettings;

        if (orderParameters?.Symbol == null || orderParameters.Account == null)
        {
            return;
        }

        // The order's cancellation token is passed to the task, so a token that is already
        // cancelled stops the task from starting.
        Task.Factory.StartNew(() =>
        {
            try
            {
                if (placingStrategyParams?.PlacingStrategyInfo != null)
                {
                    bool hasSymbolPermission =
                        Core.Instance.RulesManager.IsAllowedBySymbol(
                            orderParameters.Symbol,
                            LicenceTypeRule.OneClickTrading) ||
                        Core.Instance.RulesManager.IsAllowedBySymbol(
                            orderParameters.Symbol,
                            LicenceTypeRule.OneClickCharting);

                    // The order is refused only when none of the listed licence rules is present
                    // and the symbol itself allows neither one-click trading nor one-click
                    // charting.
                    if (Core.Instance.Licences.GetLicenceRuleItem(LicenceTypeRule.OneClickCharting) == null &&
                        Core.Instance.Licences.GetLicenceRuleItem(LicenceTypeRule.OneClickPortfolio) == null &&
                        Core.Instance.Licences.GetLicenceRuleItem(LicenceTypeRule.OneClickTrading) == null &&
                        Core.Instance.Licences.GetLicenceRuleItem(LicenceTypeRule.MarketByPrice) == null &&
                        Core.Instance.Licences.GetLicenceRuleItem(LicenceTypeRule.OneClickTrading) == null &&
                        !hasSymbolPermission)
                    {
                        Core.Instance.Licences.OnLicenceCheckError(LicenceType.Trade, string.Empty);

                        return;
                    }

                    OrderPlacingStrategy placingStrategy = Core.Instance.OrderPlacingStrategies.CreateStrategy(placingStrategyParams.PlacingStrategyInfo);
                    // A null settings list is replaced by an empty one before placing.
                    placingStrategy.Settings = settings ?? new List<SettingItem>();

                    TradingOperationResult orderPlacementResult = placingStrategy.PlaceOrder(orderParameters);

                    // Only a Failure status reaches the user; any other status, or a null result,
                    // is silent.
                    if (orderPlacementResult != null && orderPlacementResult.Status == TradingOperationResultStatus.Failure)
                    {
                        Application.Instance.Notifications.ShowTradingError(orderPlacementResult.Message);
                    }
                }
                else
                {
                    // With no strategy chosen, the licence check above is skipped.
                    TradingOperationResult orderPlacementResult = Core.Instance.PlaceOrder(orderParameters);

                    if (orderPlacementResult != null && orderPlacementResult.Status == TradingOperationResultStatus.Failure)
                    {
                        Application.Instance.Notifications.ShowTradingError(orderPlacementResult.Message);
                    }
                }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }, orderParameters.CancellationToken);
    }

    protected override string GetProcessingMessage(object sender)
    {
        // The message names the plugin when the sender is one; otherwise it speaks of a new trade
        // entry window.
        if (sender is Plugin plugin)
        {
            return $"Plugin {plugin.PluginInfo.Title} will be closed after executing {CustomHotkeyInfo.HotkeyType.GetDescription()}";
        }

        return $"New trade entry window will be closed after executing {CustomHotkeyInfo.HotkeyType.GetDescription()}";
    }
}

/*
 * Runs an order entry panel embedded in another plugin. Its shared members mostly forward to the
 * view model, and it raises named events when the symbol, the account or the additional order
 * parameters change. View model property changes go through OnViewModelPropertyChanged to handlers
 * that toggle CSS classes or call script on the browser's "panel" element. The slim-mode handler
 * also resizes the window and asks the parent plugin to relayout. Context menu items write flags
 * back into the view model. Digit keys pick a quantity multiplier, and the "qtyButtons" parameter
 * is stripped from linking arguments both on send and on receive.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using OrderEntryPanel.Business.ButtonActions;
using OrderEntryPanel.Business.Locators;
using OrderEntryPanel.ViewModels;
using OrderEntryPanel.Views;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Attributes;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;

namespace OrderEntryPanel;

#nullable enable

/// <summary>
/// Specializes the generic order entry panel with the embedded view model and view; members marked
/// SharedMember are the ones exposed through that attribute, and most of them go straight to the
/// view model.
/// </summary>
public class EmbeddedOrderEntryPanel :
    OrderEntryPanel<EmbeddedOrderEntryViewModel, EmbeddedOrderEntryView>
{
    /// <summary>
    /// CSS class names added to or removed from the "panel" element by the slim-mode and no-labels
    /// handlers.
    /// </summary>
    private const string CLASS_SLIM = "slim";
    private const string CLASS_NO_LABELS = "nolabels";
    /// <summary>
    /// Width applied through the Width setter when slim mode is off; OnSlimModeChanged picks
    /// between this and SLIM_OE_WIDTH.
    /// </summary>
    private const int DEFAULT_OE_WIDTH = 113;
    private const int SLIM_OE_WIDTH = 53;

    /// <summary>
    /// Registers a borderless, non-resizable panel window that is hidden from the taskbar;
    /// SupportedEvents lists every event name this class passes to RizeEvent, so a new event must
    /// be added here too.
    /// </summary>
    public static PluginInfo GetInfo()
    {
        var info = new PluginInfo
        {
            Name = "EmbeddedOrderEntry",
            FolderName = "OrderEntryPanel",
            TemplateName = "layoutEmbedded.html",
            Group = PluginGroup.Panel,
            SortIndex = 0,
            WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
            {
                AllowsTransparency = true, ResizeMode = NativeResizeMode.NoResize, ShowInTaskbar = false, HeaderVisible = false
            },
            SupportedEvents =
            [
                "SelectedSymbolChanged",
                "SelectedAccountChanged",
                "OrderParametersChanged",
                "OnOEVisibilityChanged",
                "OnCallOrderEntrySettings",
            ]
        };
        return info;
    }

    /// <summary>
    /// Width is fixed at 165 while the height follows the base default.
    /// </summary>
    public override Size DefaultSize
        => new(165, base.DefaultSize.Height);

    /// <summary>
    /// Overridden only to carry the SharedMember attribute; get and set go straight to the base
    /// property.
    /// </summary>
    [SharedMember]
    public override Symbol? CurrentSymbol { get => base.CurrentSymbol; set => base.CurrentSymbol = value; }

    [SharedMember]
    public override Account? CurrentAccount { get => base.CurrentAccount; set => base.CurrentAccount = value; }

    [SharedMember]
    public double Quantity { get => ViewModel.Quantity; set => ViewModel.Quantity = value; }

    [SharedMember]
    public string? QuickButtons { get => ViewModel.QuickButtons; set => ViewModel.QuickButtons = value; }

    /// <summary>
    /// Maps to the view model's manual lock flag, not to any other lock state it may hold.
    /// </summary>
    [SharedMember]
    public bool IsTradingLocked { get => ViewModel.IsTradingLockedManually; set => ViewModel.IsTradingLockedManually = value; }

    [SharedMember]
    public string? SendingSource { get => ViewModel.SendingSource; set => ViewModel.SendingSource = value; }

    [SharedMember]
    public int Width
    {
        get => ViewModel.Width;
        // The value is stored in the view model first, so it survives when no window layout exists
        // yet; the layout is resized only once a window is present.
        set
        {
            ViewModel.Width = value;
            if (Window?.Layout == null)
            {
                return;
            }

            // The resize runs through Window.Invoke, and the lambda reads Width, which is
            // ViewModel.Width, at the moment it executes.
            Window.Invoke(() => Window.Layout.Width = Width);
        }
    }

    [SharedMember]
    public bool IsDefaultTemplateExists => OrderEntryViewModel.IsDefaultTemplateExists;

    /// <summary>
    /// Has a private setter and defaults to Right; only the Settings setter changes it.
    /// </summary>
    [SharedMember]
    public EmbeddedOrderEntryPanelAlignment Alignment { get; private set; } = EmbeddedOrderEntryPanelAlignment.Right;

    /// <summary>
    /// Builds a template for callers rather than a ready order. It takes the view model's current
    /// parameters, optionally overrides the order type, filters them by that type's settings, then
    /// sets Price, TriggerPrice and TrailOffset to NaN. The result is null when the filtered
    /// parameters are not PlaceOrderRequestParameters.
    /// </summary>
    [SharedMember]
    public PlaceOrderRequestParameters? GetCurrentPlaceOrderParameters(OrderType? orderType)
    {
        var orderParameters = ViewModel.GetOrderParameters();
        // A null order type keeps whatever type the view model already holds.
        if (orderType != null)
        {
            orderParameters.OrderTypeId = orderType.Id;
        }
        orderParameters = ViewModel.FilterOrderTypeSettings(orderParameters);

        orderParameters.Price = double.NaN;
        orderParameters.TriggerPrice = double.NaN;
        orderParameters.TrailOffset = double.NaN;
        return orderParameters as PlaceOrderRequestParameters;
    }

    /// <summary>
    /// Returns false when there is no view model; otherwise it returns the view model's PlaceOrder
    /// result.
    /// </summary>
    [SharedMember]
    public bool TryPlaceOrder(OrderRequestParameters requestParameters, Action? onSuccessCallback = null)
    {
        return ViewModel?.PlaceOrder(requestParameters, onSuccessCallback) ?? false;
    }

    /// <summary>
    /// Write-only: assigning any object hands it untyped to the view model's ExecuteCommand.
    /// </summary>
    [SharedMember]
    public object ExecuteAction
    {
        set => ViewModel.ExecuteCommand(value);
    }

    /// <summary>
    /// After a child-mode switch, re-applies the switched-sides, slim and no-labels states so the
    /// HTML matches the view model; the slim step also resets Width and relayouts the parent.
    /// </summary>
    protected override void OnChildModeChanged()
    {
        base.OnChildModeChanged();
        OnSwitchSidesChanged();
        OnSlimModeChanged();
        OnNoLabelChanged();
    }

    /// <summary>
    /// The base handles every property first; only the names listed below get panel-specific
    /// handling, and any other name is ignored here.
    /// </summary>
    private protected override void OnViewModelPropertyChanged(string propertyName)
    {
        base.OnViewModelPropertyChanged(propertyName);

        switch (propertyName)
        {
            case nameof(EmbeddedOrderEntryViewModel.Symbol):
                OnSymbolChanged();
                break;
            case nameof(EmbeddedOrderEntryViewModel.Account):
                OnAccountChanged();
                break;
            case nameof(EmbeddedOrderEntryViewModel.AdditionalParameters):
                OnAdditionalParametersChanged();
                break;
            case nameof(EmbeddedOrderEntryViewModel.IsSwitchSidesEnabled):
                OnSwitchSidesChanged();
                break;
            case nameof(EmbeddedOrderEntryViewModel.IsSlimModeEnabled):
                OnSlimModeChanged();
                break;
            case nameof(EmbeddedOrderEntryViewModel.IsNoLabelsEnabled):
                OnNoLabelChanged();
                break;
        }
    }

    // Fire event with selected symbol
    private void OnSymbolChanged() => RizeEvent("SelectedSymbolChanged", CurrentSymbol);

    // Fire event with selected account
    private void OnAccountChanged() => RizeEvent("SelectedAccountChanged", CurrentAccount);

    /// <summary>
    /// ToList builds a new list from the DeepCopy result, so the event argument is not the view
    /// model's own collection.
    /// </summary>
    private void OnAdditionalParametersChanged() =>
        RizeEvent("OrderParametersChanged", ViewModel.AdditionalParameters.DeepCopy().ToList());

    /// <summary>
    /// The order matters: toggle the class, set Width (which resizes this window), re-localize,
    /// then relayout the parent on its own window thread. For example, enabling slim mode adds
    /// "slim" and sets width 53; disabling it removes "slim" and sets 113.
    /// </summary>
    private void OnSlimModeChanged()
    {
        Window?.Browser?.UpdateHtml("panel", ViewModel.IsSlimModeEnabled ? HtmlAction.AddClass : HtmlAction.RemoveClass, CLASS_SLIM);
        Width = ViewModel.IsSlimModeEnabled ? SLIM_OE_WIDTH : DEFAULT_OE_WIDTH;
        Localize();

        if (ParentPlugin is Plugin parent && parent.Window != null)
        {
            parent.Window.Invoke(() => parent.UpdateLayout());
        }
    }

    private void OnSwitchSidesChanged()
    {
        // bool.ToString gives "True" or "False", and ToLower turns it into a script literal, e.g.
        // SwitchSides(true).
        Window?.Browser?.UpdateHtml("panel", HtmlAction.ExecFunction, $"SwitchSides({ViewModel.IsSwitchSidesEnabled.ToString().ToLower()})");
    }

    private void OnNoLabelChanged()
    {
        Window?.Browser?.UpdateHtml("panel", ViewModel.IsNoLabelsEnabled ? HtmlAction.AddClass : HtmlAction.RemoveClass, CLASS_NO_LABELS);
    }

    /// <summary>
    /// A separator is added only when the base returned items, so the menu never starts with one.
    /// The checkable items set the same view model flags that OnViewModelPropertyChanged dispatches
    /// on.
    /// </summary>
    private protected override List<NativeMenuItem> GetContextMenu()
    {
        var contextItems = base.GetContextMenu();
        if (contextItems.Count > 0)
        {
            contextItems.Add(new NativeMenuSeparator());
        }

        // Only raises the visibility event with false; the panel does not hide itself here.
        contextItems.Add(new NativeMenuItem
        {
            Text = loc._("Hide"),
            Action = _ => RizeEvent("OnOEVisibilityChanged", false)
        });

        contextItems.Add(new NativeMenuItem
        {
            Text = loc._("Swap Buy/Sell Buttons"),
            IsCheckable = true,
            Checked = ViewModel.IsSwitchSidesEnabled,
            Action = i =>
                       {
                           ViewModel.IsSwitchSidesEnabled = i.Checked;
                       }
        });

        contextItems.Add(new NativeMenuItem
        {
            Text = loc._("Slim mode"),
            IsCheckable = true,
            Checked = ViewModel.IsSlimModeEnabled,
            Action = i =>
                       {
                           ViewModel.IsSlimModeEnabled = i.Checked;
                       }
        });

        contextItems.Add(new NativeMenuItem
        {
            Text = loc._("No labels"),
            IsCheckable = true,
            Checked = ViewModel.IsNoLabelsEnabled,
            Action = i =>
                       {
                           ViewModel.IsNoLabelsEnabled = i.Checked;
                       }
        });

        // The first two entries flip their flag from its current value instead of reading the
        // item's Checked state; each entry after them groups the actions passed to
        // CreateContextMenuItem.
        contextItems.Add(new NativeMenuItem // View
        {
            Text = loc._("View"),
            Items =
            [
                 new NativeMenuItem
                 {
                     Text = loc._("Account lookup"),
                     Action = _ => ViewModel.ShowAccountLookup = !ViewModel.ShowAccountLookup,
                     Checked = ViewModel.ShowAccountLookup,
                     ClickType = NativeMenuClickType.Check,
                     IsCheckable = true,
                 },
                 new NativeMenuItem
                 {
                     Text = loc._("Position info"),
                     Action = _ => ViewModel.PositionsAndOrdersInfoViewModel.Visible = !ViewModel.PositionsAndOrdersInfoViewModel.Visible,
                     Checked = ViewModel.PositionsAndOrdersInfoViewModel.Visible,
                     ClickType = NativeMenuClickType.Check,
                     IsCheckable = true,
                 },
                 CreateContextMenuItem(
                     ViewModel.SellAskAction,
                     ViewModel.BuyAskAction
                     ),
                 CreateContextMenuItem(
                     ViewModel.SellBidAction,
                     ViewModel.BuyBidAction
                     ),
                 CreateContextMenuItem(
                     ViewModel.SellMarketAction,
                     ViewModel.BuyMarketAction
                     ),
                 CreateContextMenuItem(
                     ViewModel.FlattenAction
                     ),
                 CreateContextMenuItem(
                     ViewModel.AccountFlattenAction
                     ),
                 CreateContextMenuItem(
                     ViewModel.FlattenAllAction
                     ),
                 CreateContextMenuItem(
                        ViewModel.ClosePositionsAction
                     ),
                 CreateContextMenuItem(
                    ViewModel.ReverseAction
                     ),
                 CreateContextMenuItem(
                    ViewModel.BreakEventAction
                     ),
                 CreateContextMenuItem(
                    ViewModel.AdjustSlTpAction
                     ),
                 CreateContextMenuItem(
                    ViewModel.ReverseAndCancelAction
                     ),
                 CreateContextMenuItem(
                    ViewModel.CancelAllOrdersAction
                     ),
                 CreateContextMenuItem(
                     ViewModel.CancelLimitsAction
                     ),
                 CreateContextMenuItem(
                    ViewModel.CancelStopsAction
                     ),
                 CreateContextMenuItem(
                    ViewModel.CancelBuyAction
                     ),
                 CreateContextMenuItem(
                    ViewModel.CancelSellAction
                     ),
                 CreateContextMenuItem(
                    ViewModel.CancelNearBuyAction
                     ),
                 CreateContextMenuItem(
                    ViewModel.CancelNearBuyLimitAction
                     ),
                 CreateContextMenuItem(
                    ViewModel.CancelNearBuyStopAction
                     ),
                 CreateContextMenuItem(
                     ViewModel.CancelFarBuyAction
                     ),
                 CreateContextMenuItem(
                     ViewModel.CancelFarBuyLimitAction),
                 CreateContextMenuItem(
                     ViewModel.CancelFarBuyStopAction
                     ),
                 CreateContextMenuItem(
                     ViewModel.CancelNearSellAction
                     ),
                 CreateContextMenuItem(
                     ViewModel.CancelNearSellLimitAction
                     ),
                 CreateContextMenuItem(
                     ViewModel.CancelNearSellStopAction
                     ),
                 CreateContextMenuItem(
                    ViewModel.CancelFarSellAction
                    ),
                 CreateContextMenuItem(
                     ViewModel.CancelFarSellLimitAction
                     ),
                 CreateContextMenuItem(
                     ViewModel.CancelFarSellStopAction
                 ),
            ]
        });

        // Raises the settings event with no argument.
        contextItems.Add(new NativeMenuItem // Settings
        {
            Text = loc._("Settings"),
            Action = _ => RizeEvent("OnCallOrderEntrySettings"),
        });

        return contextItems;
    }

    /// <summary>
    /// Needs at least one action, since the label comes from the first one through First. The item
    /// is checked only when no action is hidden, and visible when any action is visible. A click
    /// flips Hidden on each action on its own, so a sell/buy pair that are both shown is checked,
    /// and one click hides both.
    /// </summary>
    private NativeMenuItem CreateContextMenuItem(params ButtonAction[] buttonActions)
    {
        return new NativeMenuItem()
        {
            Text = loc._(buttonActions.First().ContextMenuName),
            ClickType = NativeMenuClickType.Check,
            IsCheckable = true,
            Checked = buttonActions.All(a => !a.Hidden),
            Visible = buttonActions.Any(a => a.Visible),
            Action = a =>
            {
                foreach (var b in buttonActions)
                {
                    b.Hidden = !b.Hidden;
                }
            },
        };
    }


    /// <summary>
    /// The base gets the key first, and a handled key stops here. Digits on the main row and the
    /// number pad both map to 0–9 by enum subtraction, e.g. NumPad3 minus NumPad0 is 3.
    /// </summary>
    public override void OnKeyDown(NativeKeyEventArgs ev)
    {
        base.OnKeyDown(ev);
        if (ev.Handled)
        {
            return;
        }

        int? quantityMultiplier = ev.Key switch
        {
            >= NativeKey.D0 and <= NativeKey.D9 => ev.Key - NativeKey.D0,
            >= NativeKey.NumPad0 and <= NativeKey.NumPad9 => ev.Key - NativeKey.NumPad0,
            _ => null,
        };
        // Other keys, and any key pressed while IsAnyInputFocused reports true, are left
        // unhandled, so digits typed into a field still reach that field.
        if (quantityMultiplier == null || IsAnyInputFocused(this, ev))
        {
            return;
        }
        View.ActivateQuantity(quantityMultiplier.Value);
        ev.Handled = true;
    }

    /// <summary>
    /// Null-conditional calls let a theme change pass when the view model or its positions child is
    /// absent.
    /// </summary>
    public override void OnThemeChanged()
    {
        base.OnThemeChanged();
        ViewModel?.PositionsAndOrdersInfoViewModel?.OnThemeChanged();
    }

    /// <summary>
    /// Removes "qtyButtons" from the outgoing linking parameters, so linked panels do not receive
    /// this panel's quick quantity buttons.
    /// </summary>
    private protected override OrderEntryLinkingArgument GetOrderEntryLinkingArgument()
    {
        var args = base.GetOrderEntryLinkingArgument();
        if (args.OrderParameters != null && args.OrderParameters.TryGetItemByName("qtyButtons", out var qtyButtons))
        {
            args.OrderParameters.Remove(qtyButtons!);
        }

        return args;
    }

    /// <summary>
    /// With no order parameters, the method returns without calling the base, so nothing from that
    /// argument is applied.
    /// </summary>
    private protected override void HandleOrderEntryLinkingArgument(OrderEntryLinkingArgument argument)
    {
        if (argument.OrderParameters == null)
        {
            return;
        }

        // Drops the incoming "qtyButtons" before the base applies the rest, so this panel keeps
        // its own quantity buttons.
        if (argument.OrderParameters.TryGetItemByName("qtyButtons", out var qtyButtons))
        {
            argument.OrderParameters.Remove(qtyButtons!);
        }

        base.HandleOrderEntryLinkingArgument(argument);
    }

    #nullable disable
    /// <summary>
    /// The getter hides the custom title setting and appends an Alignment selector holding the
    /// current value; the setter reads Alignment back before passing the whole list to the base.
    /// </summary>
    public override IList<SettingItem> Settings
    {
        get
        {
            var result = base.Settings;
            var customTitle = result.GetItemByName(PluginSettingsPredefinedKeys.CustomTitle);
            customTitle.VisibilityMode = VisibilityMode.Hidden;

            result.Add(new SettingItemSelectorLocalized("Alignment", Alignment,
                new List<SelectItem>()
                {
                    new("Right", EmbeddedOrderEntryPanelAlignment.Right),
                    new("Left", EmbeddedOrderEntryPanelAlignment.Left)
                }, 0)
            {
                Text = "Alignment",
            });

            return result;
        }

        set
        {
            // When no "Alignment" entry is found, the current alignment stays unchanged.
            if (value.TryGetValue("Alignment", out EmbeddedOrderEntryPanelAlignment val))
                Alignment = val;
            base.Settings = value;
        }
    }
}

/*
 * Extends the base order-entry view model with a panel of trading buttons, a row of quick value
 * buttons and several display options. The Settings getter builds a tree of panel flags,
 * quick-button options, a positions-and-orders child group and one group per button action; the
 * setter reads the same keys back and routes each action group to its action by Id. The additional
 * order parameters are rebuilt from the symbol's Market, Limit and Stop order types whenever the
 * symbol, slim mode or the show-parameters flag changes, and the quick-buttons item is inserted
 * after Quantity. Button handlers log the click, then either build and place an order request, or
 * find the target orders or position and run the operation on a background task once the user
 * confirms. OnTimerTick refreshes the allowed trading operations and then each action's enabled
 * state.
 */
using OrderEntryPanel.Business.ButtonActions;
using OrderEntryPanel.Business.Services;
using OrderEntryPanel.Business.Services.BalanceCalculatorServices;
using OrderEntryPanel.Exceptions;
using OrderEntryPanel.Models;
using OrderEntryPanel.ViewControllers.QuickButtons;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Analytics;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.BusinessLayer.DataBinding.Extensions;
using TradingPlatform.BusinessLayer.Filters.Intersections;
using TradingPlatform.BusinessLayer.Sentry;
using TradingPlatform.BusinessLayer.Settings;
using TradingPlatform.BusinessLayer.Settings.Comparers;
using TradingPlatform.BusinessLayer.Settings.Rules;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.EqualityComparers;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using SelectItemDefault = TradingPlatform.BusinessLayer.SelectItem;

namespace OrderEntryPanel.ViewModels
{
    public class EmbeddedOrderEntryViewModel : OrderEntryViewModel
    {
        #region Fields
        /// <summary>
        /// Initial quick-button string, separated by semicolons; the constructor assigns it to
        /// QuickButtons, and a loaded setting or a template with a non-null value replaces it.
        /// </summary>
        private const string DEFAULT_QUANTITY_BUTTONS = "1;2;5;10;x";
        private bool isSwitchSidesEnabled;
        private bool isSlimModeEnabled;
        private bool isNoLabelsEnabled;
        private bool isShowOrderParametersChecked;
        private string quickButtons;
        private int width;
        private int buttonIndexToExecute;

        /// <summary>
        /// Setting names that GetOrderTypeParameters keeps in every case, whether or not additional
        /// order parameters are shown.
        /// </summary>
        private static readonly string[] regularOrderTypeSettings = new string[]
        {
            "Quantity", "Time in force",
            "Total", "Balance percent"
        };

        /// <summary>
        /// Setting names dropped from the additional parameters when additional order parameters
        /// are shown. When they are hidden, only the regular names above survive. The button
        /// handlers set Side themselves, and the bid/ask handlers also set Price.
        /// </summary>
        private static readonly string[] ignoredOrderTypeSettings = new string[]
        {
            "Side", "Price",
            "TriggerPrice",
            "TrailOffset"
        };

        /// <summary>
        /// Every button action created in the constructor, in creation order. The list drives the
        /// per-action settings groups, the Id lookup in ExecuteCommand and the settings setter,
        /// slim-mode propagation, and the enability check on each timer tick.
        /// </summary>
        private readonly List<ButtonAction> actions;
        private bool isShowCommentChecked;
        /// <summary>
        /// Created once in the constructor. The AdditionalParameters setter inserts it after the
        /// Quantity item. It is still null during the first parameter rebuild, which the
        /// constructor triggers before assigning it.
        /// </summary>
        private readonly SettingItemQuickButtons quickButtonsItem;


        /// <summary>
        /// Looked up again in UpdateParticularSettingItems because the parameter list is rebuilt.
        /// While it is null, UpdateCommentItem does nothing.
        /// </summary>
        private SettingItem commentItem;
        /// <summary>
        /// Both risk rows start visible. They are shown only while a stop loss is set, as
        /// PopulateBalanceCalculator checks.
        /// </summary>
        private bool isShowRiskValueChecked = true;

        private bool isShowRiskPercentChecked = true;
        #endregion

        #region Properties

        #region Settings

        [Bindable("additionalParameters")]
        public override IList<SettingItem> AdditionalParameters
        {
            get
            {
                return base.AdditionalParameters;
            }

            set
            {
                // A null list goes to the base unchanged. Otherwise the incoming list is changed
                // in place: any item named "qtyButtons" is removed, and this view model's own
                // quick-buttons item is added back. The list never carries two quick-button rows.
                if (value != null)
                {
                    var qtyButtonsItem = value.GetItemByName("qtyButtons");

                    if (qtyButtonsItem != null)
                    {
                        value.Remove(qtyButtonsItem);
                    }

                    if (quickButtonsItem != null)
                    {
                        // If the list has no Quantity item, the quick-buttons item is not added,
                        // so the panel shows no quick buttons for that order-type set.
                        var quantityItem = value.GetItemByName(nameof(OrderRequestParameters.Quantity));

                        if (quantityItem != null)
                        {
                            // Places the quick buttons directly after Quantity. For example,
                            // Quantity at SortIndex 3 puts the quick buttons at 4.
                            quickButtonsItem.SortIndex = quantityItem.SortIndex + 1;
                            value.Add(quickButtonsItem);

                        }
                    }

                }

                base.AdditionalParameters = value;
            }
        }

        [Bindable("isSwitchSidesEnabled")]
        public bool IsSwitchSidesEnabled
        {
            get => isSwitchSidesEnabled;
            set => SetValue(ref isSwitchSidesEnabled, value);
        }

        [Bindable("isSlimModeEnabled")]
        public bool IsSlimModeEnabled
        {
            get => isSlimModeEnabled;
            set
            {
                // SetValue returns false when the value is unchanged, so assigning the same flag
                // again neither touches the actions nor rebuilds the parameters.
                if (!SetValue(ref isSlimModeEnabled, value))
                {
                    return;
                }

                // Each action gets the new flag before the rebuild in OnSlimModeChanged, which
                // also relabels the time-in-force choices.
                foreach (var action in actions)
                {
                    action.IsSlimModeEnabled = IsSlimModeEnabled;
                }

                OnSlimModeChanged();
            }
        }

        [Bindable("isNoLabelsEnabled")]
        public bool IsNoLabelsEnabled
        {
            get => isNoLabelsEnabled;
            set => SetValue(ref isNoLabelsEnabled, value);
        }

        /// <summary>
        /// Private but bindable. Each real change rebuilds the order-type parameters and keeps the
        /// values already entered, because it passes true.
        /// </summary>
        [Bindable("isShowOrderParametersEnabled")]
        private bool IsShowOrderParametersChecked
        {
            get => isShowOrderParametersChecked;
            set
            {
                if (!SetValue(ref isShowOrderParametersChecked, value))
                {
                    return;
                }

                PopulateOrderTypeParameters(true);
            }
        }

        [Bindable("quickButtons")]
        public string QuickButtons
        {
            get => quickButtons;
            set
            {
                if (!SetValue(ref quickButtons, value))
                {
                    return;
                }

                // Keeps the displayed quick-buttons item in step with the string, whether it was
                // set from settings, a template or the constructor.
                if (quickButtonsItem != null)
                {
                    quickButtonsItem.Value = QuickButtons;
                }
            }
        }

        [Bindable("width")]
        public int Width
        {
            get => width;
            set
            {
                if (!SetValue(ref width, value))
                {
                    return;
                }

                if (quickButtonsItem != null)
                {
                    // The quick-buttons row is 10 narrower than the panel; for example, a width of
                    // 300 gives a row 290 wide.
                    quickButtonsItem.Width = Width - 10;
                }
            }
        }

        /// <summary>
        /// -1 is the idle value. ExecuteCommand sets an index and immediately resets it to -1, so
        /// each call produces a change, even for the same index twice in a row.
        /// </summary>
        [Bindable("index")]
        private int ButtonIndexToExecute
        {
            get => buttonIndexToExecute;
            set
            {
                SetValue(ref buttonIndexToExecute, value);
            }
        }
        #endregion

        public PositionsAndOrdersInfoViewModel PositionsAndOrdersInfoViewModel { get; private set; }

        public int BreakevenOffset { get; private set; }

        public ButtonAction BuyAskAction { get; }
        public ButtonAction SellAskAction { get; }
        public ButtonAction BuyBidAction { get; }
        public ButtonAction SellBidAction { get; }
        public ButtonAction BuyMarketAction { get; }
        public ButtonAction SellMarketAction { get; }
        public ButtonAction FlattenAction { get; }
        public ButtonAction AccountFlattenAction { get; }
        public ButtonAction FlattenAllAction { get; }
        public ButtonAction ClosePositionsAction { get; }
        public ButtonAction ReverseAction { get; }
        public ButtonAction ReverseAndCancelAction { get; }
        public ButtonAction BreakEventAction { get; }
        public ButtonAction AdjustSlTpAction { get; }
        public ButtonAction CancelAllOrdersAction { get; }
        public ButtonAction CancelBuyAction { get; }
        public ButtonAction CancelNearBuyAction { get; }
        public ButtonAction CancelNearBuyLimitAction { get; }
        public ButtonAction CancelNearBuyStopAction { get; }
        public ButtonAction CancelFarBuyAction { get; }
        public ButtonAction CancelFarBuyLimitAction { get; }
        public ButtonAction CancelFarBuyStopAction { get; }
        public ButtonAction CancelSellAction { get; }
        public ButtonAction CancelNearSellAction { get; }
        public ButtonAction CancelNearSellLimitAction { get; }
        public ButtonAction CancelNearSellStopAction { get; }
        public ButtonAction CancelFarSellAction { get; }
        public ButtonAction CancelFarSellLimitAction { get; }
        public ButtonAction CancelFarSellStopAction { get; }
        public ButtonAction CancelLimitsAction { get; }
        public ButtonAction CancelStopsAction { get; }

        public override IList<SettingItem> Settings
        {
            get
            {
                // Panel-specific items are appended to the list the base returns, so the base
                // items keep their own names and order.
                var baseSettings = base.Settings;

                baseSettings.Add(new SettingItemGroup("PositionsAndOrdersInfo", PositionsAndOrdersInfoViewModel.Settings));

                // SortIndex values 10 to 60 fix the order of the panel options. The entries that
                // carry a visibility relation appear only while "showAdditionalOrderParameters" is
                // true.
                baseSettings.Add(new SettingItemBoolean("switchSides", IsSwitchSidesEnabled)
                {
                    Text = loc._("Swap Buy/Sell Buttons"), SortIndex = 10
                });

                baseSettings.Add(new SettingItemBoolean("slimMode", IsSlimModeEnabled)
                {
                    Text = loc._("Slim mode"), SortIndex = 20
                });

                baseSettings.Add(new SettingItemBoolean("noLabels", IsNoLabelsEnabled)
                {
                    Text = loc._("No labels"), SortIndex = 30
                });

                baseSettings.Add(new SettingItemBoolean("showAdditionalOrderParameters", IsShowOrderParametersChecked)
                {
                    Text = loc._("Show additional order parameters"), SortIndex = 40
                });

                baseSettings.Add(new SettingItemBoolean("showComment", IsShowCommentChecked)
                {
                    Text = loc._("Show comment"), SortIndex = 43, Relation = new SettingItemRelationVisibility("showAdditionalOrderParameters", true)
                });

                baseSettings.Add(new SettingItemBoolean("showRisk", IsShowRiskValueChecked)
                {
                    Text = loc._("Show risk, $"), SortIndex = 44, Relation = new SettingItemRelationVisibility("showAdditionalOrderParameters", true)
                });

                // Both risk toggles use SortIndex 44. Moving "resetQuantity" to 45 below places it
                // after them and before the quick-button options at 50 and 55.
                baseSettings.Add(new SettingItemBoolean("showRiskPercent", IsShowRiskPercentChecked)
                {
                    Text = loc._("Show risk, %"), SortIndex = 44, Relation = new SettingItemRelationVisibility("showAdditionalOrderParameters", true)
                });

                var quantity = baseSettings.GetItemByName("resetQuantity");

                if (quantity != null)
                {
                    quantity.SortIndex = 45;
                }

                baseSettings.Add(new SettingItemTextArea("OEQtyButtons", QuickButtons)
                {
                    Text = loc._("Quick buttons"), SortIndex = 50
                });

                // The stored values "Quantity", "Total" and "Balance percent" are the same strings
                // OnQuickButtonClick switches on. Only the display texts are localized.
                baseSettings.Add(new SettingItemSelectorLocalized("OEQtyButtonsMode", QuickButtonsMode,
                    new List < SelectItemDefault >
                    {
                        new SelectItemDefault (loc._("Quantity"), "Quantity"),
                        new SelectItemDefault(loc._("Total"), "Total"),
                        new SelectItemDefault(loc._("Balance percent"), "Balance percent")
                    }) { Text = loc._("Quick buttons mode"), SortIndex = 55 });

                baseSettings.Add(new SettingItemInteger(nameof(BreakevenOffset), BreakevenOffset)
                {
                    Text = loc._("Breakeven Offset, ticks"), SortIndex = 60, Increment = 1, Relation = new SettingItemRelationVisibility("showAdditionalOrderParameters", true)
                });

                // All action groups share one "Trading Buttons" separator at 1000, so they appear
                // after every panel option.
                var oeActionsSeparator = new SettingItemSeparatorGroup(loc._("Trading Buttons"), 1000);
                List<SettingItem> orderEntryActions = new();

                foreach (var action in actions)
                {
                    // The cast requires each action's Settings to be a List<SettingItem>. Any
                    // other list type throws InvalidCastException here.
                    var actionsSettings = action.Settings;
                    ((List<SettingItem>)actionsSettings).ForEach(s => s.SeparatorGroup = oeActionsSeparator);
                    // The group is named after the action Id. The setter uses that name to route
                    // the values back to the same action.
                    orderEntryActions.Add(new SettingItemGroup(action.Id, actionsSettings));
                }

                baseSettings.Add(new SettingItemGroup("actions", orderEntryActions));

                return baseSettings;
            }
            set
            {
                // The base is restored first. Then each flag is read, with its current value as
                // the fallback, so a missing key leaves that option as it is.
                base.Settings = value;
                var settingsHolder = new SettingsHolder(value);

                IsSwitchSidesEnabled = value.GetValueOrDefault(IsSwitchSidesEnabled, "switchSides");
                IsSlimModeEnabled = value.GetValueOrDefault(IsSlimModeEnabled, "slimMode");
                IsNoLabelsEnabled = value.GetValueOrDefault(IsNoLabelsEnabled, "noLabels");
                // Assigning this flag rebuilds the order-type parameters when it changes. The
                // comment flag that follows then applies its visibility to whatever Comment item
                // exists at that moment.
                IsShowOrderParametersChecked = value.GetValueOrDefault(IsShowOrderParametersChecked, "showAdditionalOrderParameters");
                IsShowCommentChecked = value.GetValueOrDefault(IsShowCommentChecked, "showComment");
                IsShowRiskValueChecked = value.GetValueOrDefault(IsShowRiskValueChecked, "showRisk");
                IsShowRiskPercentChecked = value.GetValueOrDefault(IsShowRiskPercentChecked, "showRiskPercent");
                QuickButtons = value.GetValueOrDefault(QuickButtons, "OEQtyButtons");
                QuickButtonsMode = value.GetValueOrDefault(QuickButtonsMode, "OEQtyButtonsMode");

                if (settingsHolder.TryGetValue("PositionsAndOrdersInfo", out var positionsAndOrdersInfoItem))
                {
                    // If the group's value is not a settings list, the `as` cast hands null to the
                    // child view model.
                    PositionsAndOrdersInfoViewModel.Settings = positionsAndOrdersInfoItem.Value as IList<SettingItem>;
                }

                if (settingsHolder.TryGetValue(nameof(BreakevenOffset), out var breakevenOffsetItem))
                {
                    // The unboxing cast throws if the stored value is not a boxed int.
                    BreakevenOffset = (int)breakevenOffsetItem.Value;
                }

                // Each entry is matched to an action by name and Id. Entries with no matching
                // action, or without a list value, are skipped silently.
                var ordersSettings = value.GetItemByName("actions")?.Value as IList<SettingItem>;

                if (ordersSettings != null)
                {
                    foreach (var item in ordersSettings)
                    {
                        var model = actions.Find(a => a.Id == item.Name);

                        if (model != null && item.Value is IList<SettingItem> settings)
                        {
                            model.Settings = settings;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// True when either the symbol or the account nets into one position. The flatten and close
        /// handlers then use the singular wording in their confirmations.
        /// </summary>
        private bool IsOnePosition => Symbol?.NettingType == NettingType.OnePosition || Account?.NettingType == NettingType.OnePosition;

        /// <summary>
        /// Replaced on every timer tick. The reverse-and-cancel task reads it again after the user
        /// confirms.
        /// </summary>
        internal AllowedTradingOperationsResult AllowedOperations { get; private set; }

        /// <summary>
        /// Reads and writes the "Quantity" item of the current additional parameters.
        /// MatchQuantityToPositionSize uses it to copy a position size into the form.
        /// </summary>
        internal double Quantity
        {
            get => AdditionalParameters.GetValue<double>("Quantity");
            set => AdditionalParameters.UpdateItemValue("Quantity", value);
        }

        /// <summary>
        /// Unlike the bindable flags, this setter uses no SetValue. It raises no change
        /// notification and re-applies the comment visibility on every assignment.
        /// </summary>
        private bool IsShowCommentChecked
        {
            get => isShowCommentChecked;
            set
            {
                isShowCommentChecked = value;
                UpdateCommentItem();
            }
        }

        /// <summary>
        /// Every assignment calls OnAdditionalParametersChanged, even when the value is the same.
        /// PopulateBalanceCalculator reads the flag to show or hide the Risk row.
        /// </summary>
        private bool IsShowRiskValueChecked
        {
            get => isShowRiskValueChecked;
            set
            {
                isShowRiskValueChecked = value;
                OnAdditionalParametersChanged();
            }
        }

        /// <summary>
        /// Same pattern as the risk-value flag, for the "Risk percent" row.
        /// </summary>
        private bool IsShowRiskPercentChecked
        {
            get => isShowRiskPercentChecked;
            set
            {
                isShowRiskPercentChecked = value;
                OnAdditionalParametersChanged();
            }
        }

        /// <summary>
        /// Holds one of the three mode strings. It is set only in the constructor, from settings
        /// and from a template.
        /// </summary>
        public string QuickButtonsMode { get; private set; }

        #endregion

        public EmbeddedOrderEntryViewModel()
        {
            // Runs first, while actions and quickButtonsItem are still unset. With no symbol,
            // GetAllowedOrderTypes is empty, so the rebuild yields an empty list, and the null
            // check in the AdditionalParameters setter skips the quick-buttons item.
            IsShowOrderParametersChecked = true;

            actions = new List<ButtonAction>();

            // The order of the Add calls fixes the order of the settings groups and of the
            // per-tick enability checks.
            actions.Add(BuyAskAction = new BuyAskButtonAction(OnBuyAsk));
            actions.Add(SellAskAction = new SellAskButtonAction(OnSellAsk));

            actions.Add(BuyBidAction = new BuyBidButtonAction(OnBuyBid));
            actions.Add(SellBidAction = new SellBidButtonAction(OnSellBid));

            actions.Add(BuyMarketAction = new BuyMarketButtonAction(OnBuyMarket));
            actions.Add(SellMarketAction = new SellMarketButtonAction(OnSellMarket));

            actions.Add(FlattenAction = new FlattenButtonAction(OnFlatten));
            actions.Add(AccountFlattenAction = new AccountFlattenButtonAction(OnAccountFlatten));
            // Flatten-all and every near/far cancel action are created with Hidden set to true.
            // The rest start with their default visibility.
            actions.Add(FlattenAllAction = new FlattenAllButtonAction(OnFlattenAll) { Hidden = true });

            actions.Add(ClosePositionsAction = new ClosePositionsButtonAction(OnClosePositions));
            actions.Add(ReverseAction = new ReverseButtonAction(OnReverse));
            actions.Add(ReverseAndCancelAction = new ReverseAndCancelButtonAction(OnReverseAndCancel));
            actions.Add(BreakEventAction = new BreakEvenButtonAction(OnBreakEven));
            actions.Add(AdjustSlTpAction = new AdjustSlTpButtonAction(OnAdjustSlTp));

            actions.Add(CancelAllOrdersAction = new CancelAllOrdersButtonAction(OnCancelAllOrders));
            actions.Add(CancelLimitsAction = new CancelLimitsButtonAction(OnCancelLimits));
            actions.Add(CancelStopsAction = new CancelStopsButtonAction(OnCancelStops));

            actions.Add(CancelBuyAction = new CancelBuyButtonAction(OnCancelBuy));
            actions.Add(CancelSellAction = new CancelSellButtonAction(OnCancelSell));

            actions.Add(CancelNearBuyAction = new CancelNearBuyButtonAction(OnCancelNearBuy)
                { Hidden = true });
            actions.Add(CancelNearBuyLimitAction =
                new CancelNearBuyLimitButtonAction(OnCancelNearBuyLimit) { Hidden = true });
            actions.Add(CancelNearBuyStopAction =
                new CancelNearBuyStopButtonAction(OnCancelNearBuyStop) { Hidden = true });
            actions.Add(CancelFarBuyAction = new CancelFarBuyButtonAction(OnCancelFarBuy) { Hidden = true });
            actions.Add(CancelFarBuyLimitAction =
                new CancelFarBuyLimitButtonAction(OnCancelFarBuyLimit) { Hidden = true });
            actions.Add(CancelFarBuyStopAction =
                new CancelFarBuyStopButtonAction(OnCancelFarBuyStop) { Hidden = true });

            actions.Add(CancelNearSellAction = new CancelNearSellButtonAction(OnCancelNearSell)
                { Hidden = true });
            actions.Add(CancelNearSellLimitAction = new CancelNearSellLimitButtonAction(OnCancelNearSellLimit)
                { Hidden = true });
            actions.Add(CancelNearSellStopAction = new CancelNearSellStopButtonAction(OnCancelNearSellStop)
                { Hidden = true });
            actions.Add(CancelFarSellAction = new CancelFarSellButtonAction(OnCancelFarSell) { Hidden = true });
            actions.Add(CancelFarSellLimitAction = new CancelFarSellLimitButtonAction(OnCancelFarSellLimit) { Hidden = true });
            actions.Add(CancelFarSellStopAction = new CancelFarSellStopButtonAction(OnCancelFarSellStop) { Hidden = true });

            // Clicks on the quick-buttons row go to OnQuickButtonClick. The item starts with the
            // still-null QuickButtons string, and the assignment below fills it.
            quickButtonsItem = new SettingItemQuickButtons(QuickButtons, 0)
                { Command = new BindingCommand(OnQuickButtonClick) };

            QuickButtons = DEFAULT_QUANTITY_BUTTONS;
            ButtonIndexToExecute = -1;
            // Quantity mode is the default until settings or a template supply another mode.
            QuickButtonsMode = "Quantity";

            PositionsAndOrdersInfoViewModel = new PositionsAndOrdersInfoViewModel();
        }

        #region Events handlers

        private protected override void OnPopulate(OrderEntryModel model)
        {
            // The base populate runs first, so the parameter rebuild below uses the model's symbol
            // and account.
            base.OnPopulate(model);

            PopulateOrderTypeParameters(true);
            CheckIsMultiBracketAllowed();

            if (model.OrderParameters.AdditionalParameters.Any())
            {
                // The model's stored values are applied to a deep copy of the current items, not
                // to the live list. The result is assigned through the setter, which re-inserts
                // the quick buttons.
                List<SettingItem> settings = AdditionalParameters.DeepCopy().ToList();

                settings.UpdateValues(model.OrderParameters.AdditionalParameters);

                AdditionalParameters = settings;
            }

            // Keeps the positions-and-orders child on the same account and symbol as the form.
            PositionsAndOrdersInfoViewModel.Account = Account;
            PositionsAndOrdersInfoViewModel.Symbol = Symbol;
        }

        internal override void PopulateTemplate(OrderEntryTemplate template)
        {
            base.PopulateTemplate(template);

            // A null value keeps the current buttons, but an empty string is accepted. The mode,
            // by contrast, changes only for a non-empty value.
            if (template.QuantityQuickButtons != null)
            {
                QuickButtons = template.QuantityQuickButtons;
            }

            if (!string.IsNullOrEmpty(template.QuickButtonsMode))
            {
                QuickButtonsMode = template.QuickButtonsMode;
            }
        }

        public void ExecuteCommand(object arg)
        {
            // String arguments are button Ids. The special "matchQtyToPositionSize" id is handled
            // before the trading-lock check, so it works even while trading is locked.
            if (arg is string btnIdStr)
            {
                if (btnIdStr == "matchQtyToPositionSize")
                {
                    MatchQuantityToPositionSize();
                    return;
                }

                var btn = actions.Find(a => a.Id == btnIdStr);

                // An unknown Id or a locked trading state makes the call do nothing.
                if (btn == null || IsTradingLocked)
                {
                    return;
                }

                btn.TryExecuteCommand();
            }
            else if (arg is int i)
            {
                // An integer argument only pulses the bindable index: it is set and then returned
                // to -1 at once.
                ButtonIndexToExecute = i;
                ButtonIndexToExecute = -1;
            }
            
        }

        public override void OnTimerTick()
        {
            base.OnTimerTick();

            // Fetched before the action checks, so each CheckEnability call sees this tick's
            // permissions through the internal property.
            AllowedOperations = TradingOperationsProcessor.GetAllowedOperationsFor(Symbol, Account);

            foreach (var action in actions)
            {
                action.CheckEnability(this);
            }

            // These assignments run after CheckEnability, so the permission values decide the
            // visibility of these actions, and the enabled state of break-even.
            ReverseAction.Visible = AllowedOperations.AllowReversePosition;
            ReverseAndCancelAction.Visible = AllowedOperations.AllowReverseAndCancel;
            BreakEventAction.Visible = AllowedOperations.AllowBreakEven;
            BreakEventAction.Enabled = AllowedOperations.EnableBreakEven;
            AdjustSlTpAction.Visible = AllowedOperations.AllowedAdjustSlTp;

            PositionsAndOrdersInfoViewModel.OnTimerTick();
        }

        private protected override void OnSymbolChanged()
        {
            base.OnSymbolChanged();

            // Entered values are kept only when a default template exists. Otherwise the new
            // symbol's order types supply fresh defaults.
            PopulateOrderTypeParameters(IsDefaultTemplateExists);
            PositionsAndOrdersInfoViewModel.Symbol = Symbol;
        }

        private protected override void OnAccountChanged()
        {
            base.OnAccountChanged();

            PositionsAndOrdersInfoViewModel.Account = Account;
        }

        private void OnSlimModeChanged()
        {
            PopulateOrderTypeParameters(true);
        }

        public override void OnNeedUpdateSettings()
        {
            base.OnNeedUpdateSettings();

            // Rebuilds without restoring values, so every item takes its order type's default.
            PopulateOrderTypeParameters(false);
        }

        private protected override void UpdateParticularSettingItems()
        {
            base.UpdateParticularSettingItems();

            // The list may have been replaced, so the Comment item is looked up again. It is null
            // when no order type offers a comment.
            commentItem = AdditionalParameters?.GetItemByName("Comment");
            UpdateCommentItem();
        }

        private protected override void CheckIsMultiBracketAllowed()
        {
            // No particular order type is considered; only the symbol and account matter here.
            IsMultiBracketAllowed = GetIsMultiBracketAllowed(Symbol, Account, null);
        }

        private protected override bool GetIsMultiBracketAllowed(Symbol symbol, Account account, OrderType orderType)
        {
            // Multi-bracket orders are refused without both a symbol and an account, or when they
            // belong to different connections.
            if (symbol == null || account == null || symbol.ConnectionId != account.ConnectionId)
            {
                return false;
            }

            try
            {
                // Any exception thrown while querying the rules manager is swallowed, and the
                // method reports false.
                return TradingPlatform.BusinessLayer.Core.Instance.RulesManager.IsAllowed("ALLOW_MULTI_SL_TP", account, symbol).Status == TradingOperationStatus.Allowed;
            }
            catch
            {
            }

            return false;
        }

        #endregion

        #region Command handlers

        private void OnQuickButtonClick(object arg)
        {
            if (arg is not QuickButtonAction qa)
            {
                return;
            }

            // The target item follows the mode. An unknown mode, or a mode whose item is missing,
            // falls back to QuantityItem; if that is also missing, the click is ignored.
            var item = QuantityItem;

            switch (QuickButtonsMode)
            {
                case "Quantity":
                    item = QuantityItem;
                    break;
                case "Total":
                    item = TotalItem;
                    break;
                case "Balance percent":
                    item = BalancePercentItem;
                    break;
            }

            if (item == null)
            {
                item = QuantityItem;
            }

            if (item == null)
            {
                return;
            }

            object newValue;

            // In balance-percent mode the item holds a boxed ulong scaled by 100. SetValue 5
            // stores 500, and Add 5 on a current 1000 gives 1500. Multiply and Divide apply the
            // raw factor, so Divide 2 turns 1500 into 750.
            if (QuickButtonsMode == "Balance percent")
            {
                try
                {
                    newValue = qa.Operation switch
                    {
                        QuickButtonOperation.SetValue => checked((ulong)qa.Value * 100ul),
                        QuickButtonOperation.Clear => 0ul,
                        QuickButtonOperation.Add => checked((ulong)item.Value + (ulong)qa.Value * 100ul),
                        QuickButtonOperation.Deduct => checked((ulong)item.Value - (ulong)qa.Value * 100ul),
                        QuickButtonOperation.Multiply => checked((ulong)item.Value * (ulong)qa.Value),
                        QuickButtonOperation.Divide => (ulong)item.Value / checked((ulong)qa.Value),
                        _ => (ulong)item.Value
                    };
                }
                catch (OverflowException)
                {
                    // Checked conversion and arithmetic raise OverflowException when a result
                    // leaves the ulong range. Add and Multiply then take the slider's StepsCount,
                    // and Deduct and Divide take 0; for example, Deduct 20 from 500 gives 0. This
                    // path requires the item to be a SettingItemSlider.
                    newValue = qa.Operation switch
                    {
                        QuickButtonOperation.Add => ((SettingItemSlider)item).StepsCount,
                        QuickButtonOperation.Multiply => ((SettingItemSlider)item).StepsCount,
                        QuickButtonOperation.Deduct => 0ul,
                        QuickButtonOperation.Divide => 0ul
                    };
                }
            }
            else
            {
                // Quantity and total values are doubles. For example, a current 10 with Multiply 2
                // becomes 20, and Clear sets 0.
                newValue = qa.Operation switch
                {
                    QuickButtonOperation.SetValue => qa.Value,
                    QuickButtonOperation.Clear => 0d,
                    QuickButtonOperation.Add => (double)item.Value + qa.Value,
                    QuickButtonOperation.Deduct => (double)item.Value - qa.Value,
                    QuickButtonOperation.Multiply => (double)item.Value * qa.Value,
                    QuickButtonOperation.Divide => (double)item.Value / qa.Value,
                    _ => item.Value
                };
            }

            // The new value is applied as a user change.
            item.SetValueWithReason(newValue, SettingItemValueChangingReason.User);
        }

        private void OnBuyAsk(object obj)
        {
            LogTradingButtonClick(obj);

            // Each order handler follows the same steps: build the request from the form, pick the
            // symbol's order type for the wanted behavior (null if it has none), trim the
            // parameters to that type, then set the side and, for limit buttons, the price.
            var request = GetOrderParameters();

            request.OrderTypeId = GetOrderType(OrderTypeBehavior.Limit)?.Id;
            // Filtering runs after the order type is chosen because it asks that type which
            // settings it defines.
            request = FilterOrderTypeSettings(request);

            request.Side = Side.Buy;
            // Buy limit at the current ask.
            request.Price = Symbol.Ask;

            PlaceOrder(request);
        }

        private void OnSellAsk(object obj)
        {
            LogTradingButtonClick(obj);

            var request = GetOrderParameters();

            request.OrderTypeId = GetOrderType(OrderTypeBehavior.Limit)?.Id;
            request = FilterOrderTypeSettings(request);

            request.Side = Side.Sell;
            // Sell limit at the current ask.
            request.Price = Symbol.Ask;

            PlaceOrder(request);
        }

        private void OnBuyBid(object obj)
        {
            LogTradingButtonClick(obj);

            var request = GetOrderParameters();

            request.OrderTypeId = GetOrderType(OrderTypeBehavior.Limit)?.Id;
            request = FilterOrderTypeSettings(request);

            request.Side = Side.Buy;
            // Buy limit at the current bid.
            request.Price = Symbol.Bid;

            PlaceOrder(request);
        }

        private void OnSellBid(object obj)
        {
            LogTradingButtonClick(obj);

            var request = GetOrderParameters();

            request.OrderTypeId = GetOrderType(OrderTypeBehavior.Limit)?.Id;
            request = FilterOrderTypeSettings(request);

            request.Side = Side.Sell;
            // Sell limit at the current bid.
            request.Price = Symbol.Bid;

            PlaceOrder(request);
        }

        private void OnBuyMarket(object obj)
        {
            LogTradingButtonClick(obj);

            var request = GetOrderParameters();
            // Market requests carry no price; only the side is set after filtering.
            request.OrderTypeId = GetOrderType(OrderTypeBehavior.Market)?.Id;
            request = FilterOrderTypeSettings(request);

            request.Side = Side.Buy;

            PlaceOrder(request);
        }

        private void OnSellMarket(object obj)
        {
            LogTradingButtonClick(obj);

            var request = GetOrderParameters();
            request.OrderTypeId = GetOrderType(OrderTypeBehavior.Market)?.Id;
            request = FilterOrderTypeSettings(request);

            request.Side = Side.Sell;

            PlaceOrder(request);
        }

        private void OnFlatten(object obj)
        {
            LogTradingButtonClick(obj);

            // The wording depends on netting. The key is formatted with the symbol name first, and
            // the formatted text is then passed to the translation call.
            var messageCode = IsOnePosition
                ? loc.key("Are you sure want to close position and cancel all orders on {0}?")
                : loc.key("Are you sure want to close all positions and cancel all orders on {0}?");

            ShowConfirmation(loc._(string.Format(messageCode, Symbol?.Name)),
                arg =>
                {
                    if (arg == TradingPlatform.PresentationLayer.Plugins.MessageBoxResult.Yes)
                    {
                        // The operation runs on the thread pool, so the confirmation callback
                        // returns at once. It runs only on Yes; any other answer does nothing.
                        Task.Run(() => Core.Instance.AdvancedTradingOperations.Flatten(Symbol, Account, SendingSource));
                    }
                }, "ConfirmHotButtonAction");
        }

        private void OnAccountFlatten(object obj)
        {
            LogTradingButtonClick(obj);

            var messageCode = IsOnePosition
                ? loc.key("Are you sure want to close position and cancel all orders on {0}?")
                : loc.key("Are you sure want to close all positions and cancel all orders on {0}?");

            ShowConfirmation(loc._(string.Format(messageCode, Account?.Name)),
                arg =>
                {
                    if (arg == TradingPlatform.PresentationLayer.Plugins.MessageBoxResult.Yes)
                    {
                        // Flattens the whole account, independent of the symbol. The confirmation
                        // names the account instead of the symbol.
                        Task.Run(() => Core.Instance.AdvancedTradingOperations.Flatten(Account, SendingSource));
                    }
                }, "ConfirmHotButtonAction");
        }

        private void OnFlattenAll(object obj)
        {
            LogTradingButtonClick(obj);

            ShowConfirmation(loc._("Are you sure want to close all positions and cancel all orders"),
                arg =>
                {
                    if (arg == TradingPlatform.PresentationLayer.Plugins.MessageBoxResult.Yes)
                    {
                        // Takes no symbol or account, so it covers every position and order the
                        // platform holds.
                        Task.Run(() => Core.Instance.AdvancedTradingOperations.Flatten(SendingSource));
                    }
                }, "ConfirmHotButtonAction");
        }

        private void OnClosePositions(object obj)
        {
            LogTradingButtonClick(obj);

            var messageCode = IsOnePosition
                ? loc.key("Are you sure want to close position on {0}?")
                : loc.key("Are you sure want to close all positions on {0}?");

            ShowConfirmation(loc._(string.Format(messageCode, Symbol.Name)),
                arg =>
                {
                    if (arg == TradingPlatform.PresentationLayer.Plugins.MessageBoxResult.Yes)
                    {
                        // Closes positions only; orders stay. Failures are reported through
                        // NotifyFailure on the returned result.
                        Task.Run(() => Core.Instance.AdvancedTradingOperations.
                                ClosePositions(Symbol, Account, SendingSource)
                            .NotifyFailure());
                    }
                }, "ConfirmHotButtonAction");
        }

        private void OnReverse(object obj)
        {
            LogTradingButtonClick(obj);

            var confirmationText = string.Format(loc.key("Are you sure want to reverse position on {0}?"), Symbol?.Name);

            ShowConfirmation(loc._(confirmationText),
                arg =>
                {
                    if (arg == TradingPlatform.PresentationLayer.Plugins.MessageBoxResult.Yes)
                    {
                        // Reverses the position without cancelling orders.
                        Task.Run(() => Core.Instance.AdvancedTradingOperations.ReversePosition(Symbol, Account, SendingSource).NotifyFailure());
                    }
                }, "ConfirmHotButtonAction");
        }

        private void OnReverseAndCancel(object obj)
        {
            LogTradingButtonClick(obj);

            var confirmationText = string.Format(loc.key("Are you sure want to reverse position and cancel orders on {0}?"), Symbol?.Name);

            ShowConfirmation(loc._(confirmationText),
                arg =>
                {
                    if (arg == MessageBoxResult.Yes)
                    {
                        Task.Run(() =>
                        {
                            // Permission is checked again inside the task because it may have
                            // changed between the last tick and the user's answer. Orders are
                            // cancelled before the position is reversed.
                            if (AllowedOperations.AllowReverseAndCancel)
                            {
                                Core.Instance.AdvancedTradingOperations.CancelOrders(Symbol, Account, SendingSource);
                                Core.Instance.AdvancedTradingOperations.ReversePosition(Symbol, Account, SendingSource).NotifyFailure();
                            }
                        });
                    }
                }, "ConfirmPositionReversing&OrdersCancellation");
        }

        private void OnBreakEven(object obj)
        {
            LogTradingButtonClick(obj);

            // The position is found when the button is clicked. If none matches the symbol and
            // account, no dialog is shown, and the task acts on this captured position.
            var position = Core.Instance.Positions.FirstOrDefault(p => p.Symbol.IsSameAs(Symbol) && p.Account.Equals(Account));

            if (position == null)
            {
                return;
            }

            var confirmationText = string.Format(loc.key("Are you sure want to break even position on {0}?"), Symbol?.Name);

            ShowConfirmation(loc._(confirmationText),
                arg =>
                {
                    if (arg == MessageBoxResult.Yes)
                    {
                        // The offset comes from the "BreakevenOffset" setting, in ticks.
                        Task.Run(() => Core.Instance.AdvancedTradingOperations.BreakEven(position, BreakevenOffset, SendingSource));
                    }
                },
                "ConfirmHotButtonAction");
        }

        private void OnAdjustSlTp(object obj)
        {
            LogTradingButtonClick(obj);

            // Same lookup as break-even. The adjustment passes the default value as its second
            // argument.
            var position = Core.Instance.Positions.FirstOrDefault(p => p.Symbol.IsSameAs(Symbol) && p.Account.Equals(Account));

            if (position == null)
            {
                return;
            }

            var confirmationText = string.Format(loc.key("Are you sure want to adjust SL/TP for position on {0}?"), Symbol?.Name);

            ShowConfirmation(loc._(confirmationText),
                arg =>
                {
                    if (arg == MessageBoxResult.Yes)
                    {
                        Task.Run(() => Core.Instance.AdvancedTradingOperations.AdjustSlTp(position, default, SendingSource));
                    }
                },
                "ConfirmHotButtonAction");
        }

        private void OnCancelAllOrders(object obj)
        {
            LogTradingButtonClick(obj);

            var confirmationText = string.Format(loc.key("Are you sure want to cancel all orders on {0}?"), Symbol?.Name);

            ShowConfirmation(loc._(confirmationText),
                arg =>
                {
                    if (arg == MessageBoxResult.Yes)
                    {
                        // Cancels every order on the symbol and account, regardless of side or
                        // type.
                        Task.Run(() => Core.Instance.AdvancedTradingOperations.CancelOrders(Symbol, Account, SendingSource));
                    }
                }, "ConfirmHotButtonAction");
        }

        private void OnCancelBuy(object obj)
        {
            LogTradingButtonClick(obj);

            var confirmationText = string.Format(loc.key("Are you sure want to cancel all buy orders on {0}?"), Symbol?.Name);

            ShowConfirmation(loc._(confirmationText),
                arg =>
                {
                    if (arg == MessageBoxResult.Yes)
                    {
                        // Cancels only buy-side orders on the symbol and account.
                        Task.Run(() => Core.Instance.AdvancedTradingOperations.CancelOrders(Symbol, Account, Side.Buy, SendingSource));
                    }
                }, "ConfirmHotButtonAction");
        }

        private void OnCancelNearBuy(object obj)
        {
            LogTradingButtonClick(obj);

            // Ranks buy orders by their distance from the last price, using Price or, when it is
            // NaN, TriggerPrice. With Last 100, a limit at 98 and a stop triggered at 103 give
            // distances 2 and 3, so the limit is the near one. With no match the order is null and
            // CancellOrder does nothing.
            var order = Core.Instance.Orders
                .Where(o =>
                    o.Symbol.IsSameAs(Symbol) && o.Account.Equals(Account) && o.Side == Side.Buy)
                .OrderBy(o => Math.Abs(Symbol.Last - (!double.IsNaN(o.Price) ? o.Price : o.TriggerPrice)))
                .FirstOrDefault();

            var confirmationText = string.Format(loc.key("Are you sure want to cancel near buy order on {0}?"), Symbol?.Name);
            CancellOrder(order, confirmationText);
        }

        private void OnCancelNearBuyLimit(object obj)
        {
            LogTradingButtonClick(obj);

            // A NaN price counts as 0 here, so its distance equals Last, and such an order ranks
            // as the farthest rather than the nearest.
            var order = Core.Instance.Orders
                .Where(o =>
                    o.Symbol.IsSameAs(Symbol) && o.Account.Equals(Account) && o.Side == Side.Buy &&
                    o.OrderType.Behavior == OrderTypeBehavior.Limit)
                .OrderBy(o => Math.Abs(Symbol.Last - (!double.IsNaN(o.Price) ? o.Price : 0)))
                .FirstOrDefault();

            var confirmationText = string.Format(loc.key("Are you sure want to cancel near buy limit order on {0}?"), Symbol?.Name);
            CancellOrder(order, confirmationText);
        }

        private void OnCancelNearBuyStop(object obj)
        {
            LogTradingButtonClick(obj);

            // Stop orders are ranked by TriggerPrice only, with a NaN trigger counted as 0.
            var order = Core.Instance.Orders
                .Where(o =>
                    o.Symbol.IsSameAs(Symbol) && o.Account.Equals(Account) && o.Side == Side.Buy &&
                    o.OrderType.Behavior == OrderTypeBehavior.Stop)
                .OrderBy(o => Math.Abs(Symbol.Last - (!double.IsNaN(o.TriggerPrice) ? o.TriggerPrice : 0)))
                .FirstOrDefault();

            var confirmationText = string.Format(loc.key("Are you sure want to cancel near buy stop order on {0}?"), Symbol?.Name);
            CancellOrder(order, confirmationText);
        }

        private void OnCancelFarBuy(object obj)
        {
            LogTradingButtonClick(obj);

            // Same distance as the near variant, but sorted descending, so the order farthest from
            // the last price is chosen. In the 100/98/103 example, the stop at 103 is picked.
            var order = Core.Instance.Orders
                .Where(o =>
                    o.Symbol.IsSameAs(Symbol) && o.Account.Equals(Account) && o.Side == Side.Buy)
                .OrderByDescending(o => Math.Abs(Symbol.Last - (!double.IsNaN(o.Price) ? o.Price : o.TriggerPrice)))
                .FirstOrDefault();

            var confirmationText = string.Format(loc.key("Are you sure want to cancel far buy order on {0}?"), Symbol?.Name);
            CancellOrder(order, confirmationText);
        }

        private void OnCancelFarBuyLimit(object obj)
        {
            LogTradingButtonClick(obj);

            // Farthest buy limit. An order whose price is NaN gets distance Last, and so wins
            // unless another order sits even farther away.
            var order = Core.Instance.Orders
                .Where(o =>
                    o.Symbol.IsSameAs(Symbol) && o.Account.Equals(Account) && o.Side == Side.Buy && o.OrderType.Behavior == OrderTypeBehavior.Limit)
                .OrderByDescending(o => Math.Abs(Symbol.Last - (double.IsNaN(o.Price) ? 0 : o.Price)))
                .FirstOrDefault();

            var confirmationText = string.Format(loc.key("Are you sure want to cancel far buy limit order on {0}?"), Symbol?.Name);
            CancellOrder(order, confirmationText);
        }

        private void OnCancelFarBuyStop(object obj)
        {
            LogTradingButtonClick(obj);

            // Farthest buy stop by TriggerPrice, with NaN counted as 0.
            var order = Core.Instance.Orders
                .Where(o =>
                    o.Symbol.IsSameAs(Symbol) && o.Account.Equals(Account) && o.Side == Side.Buy && o.OrderType.Behavior == OrderTypeBehavior.Stop)
                .OrderByDescending(o => Math.Abs(Symbol.Last - (double.IsNaN(o.TriggerPrice) ? 0 : o.TriggerPrice)))
                .FirstOrDefault();

            var confirmationText = string.Format(loc.key("Are you sure want to cancel far buy stop order on {0}?"), Symbol?.Name);
            CancellOrder(order, confirmationText);
        }

        private void OnCancelSell(object obj)
        {
            LogTradingButtonClick(obj);

            var confirmationText = string.Format(loc.key("Are you sure want to cancel all sell orders on {0}?"), Symbol?.Name);

            ShowConfirmation(loc._(confirmationText),
                arg =>
                {
                    if (arg == MessageBoxResult.Yes)
                    {
                        // Sell-side counterpart of the cancel-buy handler.
                        Task.Run(() => Core.Instance.AdvancedTradingOperations.CancelOrders(Symbol, Account, Side.Sell, SendingSource));
                    }
                }, "ConfirmHotButtonAction");
        }

        private void OnCancelNearSell(object obj)
        {
            LogTradingButtonClick(obj);

            // Nearest sell order by price, falling back to TriggerPrice, as on the buy side.
            var order = Core.Instance.Orders
                .Where(o =>
                    o.Symbol.IsSameAs(Symbol) && o.Account.Equals(Account) && o.Side == Side.Sell)
                .OrderBy(o => Math.Abs(Symbol.Last - (!double.IsNaN(o.Price) ? o.Price : o.TriggerPrice)))
                .FirstOrDefault();

            var confirmationText = string.Format(loc.key("Are you sure want to cancel near sell order on {0}?"), Symbol?.Name);
            CancellOrder(order, confirmationText);
        }

        private void OnCancelNearSellLimit(object obj)
        {
            LogTradingButtonClick(obj);

            // Nearest sell limit by price, with NaN counted as 0.
            var order = Core.Instance.Orders
                .Where(o =>
                    o.Symbol.IsSameAs(Symbol) && o.Account.Equals(Account) && o.Side == Side.Sell && o.OrderType.Behavior == OrderTypeBehavior.Limit)
                .OrderBy(o => Math.Abs(Symbol.Last - (double.IsNaN(o.Price) ? 0 : o.Price)))
                .FirstOrDefault();

            var confirmationText = string.Format(loc.key("Are you sure want to cancel near sell limit order on {0}?"), Symbol?.Name);
            CancellOrder(order, confirmationText);
        }

        private void OnCancelNearSellStop(object obj)
        {
            LogTradingButtonClick(obj);

            // Nearest sell stop by TriggerPrice, with NaN counted as 0.
            var order = Core.Instance.Orders
                .Where(o =>
                    o.Symbol.IsSameAs(Symbol) && o.Account.Equals(Account) && o.Side == Side.Sell && o.OrderType.Behavior == OrderTypeBehavior.Stop)
                .OrderBy(o => Math.Abs(Symbol.Last - (double.IsNaN(o.TriggerPrice) ? 0 : o.TriggerPrice)))
                .FirstOrDefault();

            var confirmationText = string.Format(loc.key("Are you sure want to cancel near sell stop order on {0}?"), Symbol?.Name);
            CancellOrder(order, confirmationText);
        }

        private void OnCancelFarSell(object obj)
        {
            LogTradingButtonClick(obj);

            // Farthest sell order by price, falling back to TriggerPrice.
            var order = Core.Instance.Orders
                .Where(o =>
                    o.Symbol.IsSameAs(Symbol) && o.Account.Equals(Account) && o.Side == Side.Sell)
                .OrderByDescending(o => Math.Abs(Symbol.Last - (!double.IsNaN(o.Price) ? o.Price : o.TriggerPrice)))
                .FirstOrDefault();

            var confirmationText = string.Format(loc.key("Are you sure want to cancel far sell order on {0}?"), Symbol?.Name);
            CancellOrder(order, confirmationText);
        }

        private void OnCancelFarSellLimit(object obj)
        {
            LogTradingButtonClick(obj);

            // Farthest sell limit by price, with NaN counted as 0.
            var order = Core.Instance.Orders
                .Where(o =>
                    o.Symbol.IsSameAs(Symbol) && o.Account.Equals(Account) && o.Side == Side.Sell && o.OrderType.Behavior == OrderTypeBehavior.Limit)
                .OrderByDescending(o => Math.Abs(Symbol.Last - (double.IsNaN(o.Price) ? 0 : o.Price)))
                .FirstOrDefault();

            var confirmationText = string.Format(loc.key("Are you sure want to cancel far sell limit order on {0}?"), Symbol?.Name);
            CancellOrder(order, confirmationText);
        }

        private void OnCancelFarSellStop(object obj)
        {
            LogTradingButtonClick(obj);

            // Farthest sell stop by TriggerPrice, with NaN counted as 0.
            var order = Core.Instance.Orders
                .Where(o =>
                    o.Symbol.IsSameAs(Symbol) && o.Account.Equals(Account) && o.Side == Side.Sell && o.OrderType.Behavior == OrderTypeBehavior.Stop)
                .OrderByDescending(o => Math.Abs(Symbol.Last - (double.IsNaN(o.TriggerPrice) ? 0 : o.TriggerPrice)))
                .FirstOrDefault();

            var confirmationText = string.Format(loc.key("Are you sure want to cancel far sell stop order on {0}?"), Symbol?.Name);
            CancellOrder(order, confirmationText);
        }

        private void OnCancelLimits(object obj)
        {
            LogTradingButtonClick(obj);

            var confirmationText = string.Format(loc.key("Are you sure want to cancel all limit orders on {0}?"), Symbol?.Name);

            ShowConfirmation(loc._(confirmationText),
                arg =>
                {
                    if (arg == MessageBoxResult.Yes)
                    {
                        // Cancels orders on the symbol and account whose type behaves as a limit,
                        // on both sides.
                        Task.Run(() => Core.Instance.AdvancedTradingOperations.CancelOrders(Symbol, Account, OrderTypeBehavior.Limit, SendingSource));
                    }
                }, "ConfirmHotButtonAction");
        }

        private void OnCancelStops(object obj)
        {
            LogTradingButtonClick(obj);

            var confirmationText = string.Format(loc.key("Are you sure want to cancel all stop orders on {0}?"), Symbol?.Name);

            ShowConfirmation(loc._(confirmationText),
                arg =>
                {
                    if (arg == MessageBoxResult.Yes)
                    {
                        // Cancels orders on the symbol and account whose type behaves as a stop,
                        // on both sides.
                        Task.Run(() => Core.Instance.AdvancedTradingOperations.CancelOrders(Symbol, Account, OrderTypeBehavior.Stop, SendingSource));
                    }
                }, "ConfirmHotButtonAction");
        }

        private void MatchQuantityToPositionSize()
        {
            if (Symbol == null || Account == null)
            {
                return;
            }

            // Unlike the break-even lookup, this one compares accounts with ==.
            var position = Core.Instance.Positions.FirstOrDefault(p => Symbol.IsSameAs(p.Symbol) && p.Account == Account);

            if (position == null)
            {
                return;
            }

            // Copying a size makes sense only when the symbol or the account nets into one
            // position. Otherwise an error naming the account's netting type is shown and the
            // quantity is left unchanged.
            if (position.Symbol.NettingType != NettingType.OnePosition && position.Account.NettingType != NettingType.OnePosition)
            {
                Application.Instance.Notifications.ShowError(
                    $"This operation is not available for '{Account?.NettingType.GetDescription()}' netting type.");

                return;
            }

            Quantity = position.Quantity;
        }
        #endregion

        #region Private methods

        private void PopulateOrderTypeParameters(bool restoreValues)
        {
            // The form's current request is the template; GetOrderTypeParameters overwrites its
            // order type id while collecting the items.
            var model = GetOrderParameters();

            var orderTypeSettings = GetOrderTypeParameters(model);

            if (restoreValues)
            {
                // With restoreValues, the values the user already entered are carried into the new
                // items by name, so a rebuild does not wipe the form.
                orderTypeSettings.UpdateValues(AdditionalParameters, false);
            }

            // Goes through the overridden setter, which removes any "qtyButtons" item and inserts
            // the quick buttons after Quantity.
            AdditionalParameters = orderTypeSettings;
        }

        private protected override IList<SettingItem> GetOrderTypeParameters(OrderRequestParameters model)
        {
            var items = GetAllowedOrderTypes();

            var allSettings = items
                   .SelectMany(orderType =>
                   {
                       // The order type id is set on the shared model before each type is asked
                       // for its settings. When ToList finishes, the model holds the last type's
                       // id.
                       model.OrderTypeId = orderType.Id;
                       return orderType.GetOrderSettings(model,
                               new FormatSettings { DisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(model.Symbol.SymbolType) });
                   })
                   .Where(item =>
                   {
                       // With additional parameters hidden, only the four regular names survive;
                       // with them shown, everything except the four ignored names survives.
                       if (regularOrderTypeSettings.Contains(item.Name)) return true;
                       if (!IsShowOrderParametersChecked) return false;
                       return !ignoredOrderTypeSettings.Contains(item.Name);
                   })
                   .Distinct(new SettingItemNameComparer()).ToList();

            // all order types have the same "Time in force" settings item
            // but each order type have different list of available tif
            // so need to select unique tif from all order types
            if (allSettings.FirstOrDefault(i => i.Name == "Time in force") is SettingItemSelectorLocalized tifSelector)
            {
                // The union of every type's allowed time-in-force values, each offered once. Slim
                // mode shows the enum name instead of its description, and the select value is the
                // enum as an int.
                var allTifSelectItems = items.SelectMany(ot => ot.AllowedTifs).Distinct().Select(tif =>
                    new TradingPlatform.BusinessLayer.SelectItem(IsSlimModeEnabled ? tif.ToString() : tif.GetDescription(), (int)tif)).ToList();
                tifSelector.Items = allTifSelectItems;
            }

            return allSettings;
        }

        private OrderType[] GetAllowedOrderTypes()
        {
            // The Market, Limit, Stop order sets which type's item wins in the name
            // de-duplication. Behaviors the symbol lacks are dropped, and with no symbol the array
            // is empty.
            return new[]
                {
                    GetOrderType(OrderTypeBehavior.Market),
                    GetOrderType(OrderTypeBehavior.Limit),
                    GetOrderType(OrderTypeBehavior.Stop)
                }
                .Where(ot => ot != null).ToArray();
        }

        internal OrderRequestParameters FilterOrderTypeSettings(OrderRequestParameters parameters)
        {
            // Requests without an order type, or without additional parameters, are returned
            // untouched.
            if (parameters?.OrderType == null || !parameters.AdditionalParameters.Any())
            {
                return parameters;
            }

            var items = parameters.OrderType.GetOrderSettings(parameters,
                new FormatSettings { DisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(parameters.Symbol.SymbolType) });

            if (items == null)
            {
                return parameters;
            }

            var comparer = new SettingItemNameEqualityComparer();
            // Keeps the request's own items (and their values) whose names the order type defines,
            // then appends the type's items the request lacks. For example, a request with
            // Quantity, Comment and TrailOffset against a type defining Quantity and Time in force
            // yields Quantity and Time in force.
            var allSettings = parameters.AdditionalParameters.Intersect(items, comparer)
                .Concat(items.Except(parameters.AdditionalParameters, comparer)).ToList();

            parameters.AdditionalParameters = allSettings;

            return parameters;
        }

        internal OrderType GetOrderType(OrderTypeBehavior behavior)
        {
            // The first of the symbol's allowed order types with that behavior. The result is null
            // when there is no symbol or no such type.
            return Symbol?.GetAlowedOrderTypes(OrderTypeUsage.Order)?.Find(ot => ot.Behavior == behavior);
        }

        private protected override OrderRequestParameters GetModelForBalanceCalculator()
        {
            var parameters = base.GetModelForBalanceCalculator();

            // The balance calculator always works with the market order type; the override below
            // supplies it.
            parameters.OrderTypeId = GetOrderTypeForBalanceCalculator()?.Id;

            return parameters;
        }

        private protected override OrderType GetOrderTypeForBalanceCalculator()
        {
            return GetOrderType(OrderTypeBehavior.Market);
        }

        private void LogTradingButtonClick(object obj)
        {
            // Only clicks from a button view bound to a ButtonAction are logged, tagged with the
            // sending source and the action Id.
            if (obj is ButtonViewController buttonView &&
                buttonView.BindingContext is ButtonAction action)
            {
                Core.Instance.Loggers.Log(this.SendingSource + " trading button clicked: " + action.Id, LoggingLevel.Information);
            }
        }

        private void UpdateCommentItem()
        {
            if (commentItem == null)
            {
                return;
            }

            // Only the comment item's visibility changes; its value stays in the parameters.
            commentItem.Visible = IsShowCommentChecked;
        }

        private protected override void PopulateBalanceCalculator()
        {
            var model = GetModelForBalanceCalculator();

            var riskItem = AdditionalParameters?.GetItemByName("Risk");

            var riskPercentItem = AdditionalParameters?.GetItemByName("Risk percent");

            if (riskItem != null)
            {
                // Each risk row is visible only while its toggle is on and the request has a stop
                // loss, since risk is measured against the stop.
                riskItem.Visible = isShowRiskValueChecked && model.StopLoss != null;
            }

            if (riskPercentItem != null)
            {
                riskPercentItem.Visible = IsShowRiskPercentChecked && model.StopLoss != null;
            }

            // The calculator receives a snapshot array of the current parameters together with the
            // market-type model.
            BalanceCalculator?.Populate(AdditionalParameters.ToArray(), model);
        }

        private protected override void CallOnPropertyChanged(SettingItem changedItem)
        {
            // Changes to items named "qtyButtons" are not forwarded to the base handling.
            if (changedItem.Name == "qtyButtons")
            {
                return;
            }

            base.CallOnPropertyChanged(changedItem);
        }

        private void CancellOrder(Order order, string confirmationText)
        {
            // A null order, when no order matched the filter, ends the call without a dialog.
            if (order == null)
            {
                return;
            }

            ShowConfirmation(loc._(confirmationText),
                arg =>
                {
                    if (arg == MessageBoxResult.Yes)
                    {
                        // The captured order is cancelled on the thread pool after the user
                        // confirms.
                        Task.Run(() => order.Cancel(SendingSource));
                    }
                }, "ConfirmHotButtonAction");
        }
        #endregion
    }
}

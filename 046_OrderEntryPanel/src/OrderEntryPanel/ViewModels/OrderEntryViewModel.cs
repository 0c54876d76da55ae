/*
 * Abstract view model behind an order entry panel. It holds the selected symbol, account, order
 * settings, stop-loss/take-profit brackets and placing strategy, and turns them into order request
 * parameters. Populate, reached directly or through PopulateTemplate, checks a model, lets
 * OnPopulate copy it into the bindable properties, then rebuilds the balance calculator and the
 * trading-lock state. While a caller sets IsPopulatingNow, the symbol, account and parameter
 * change reactions are skipped. The execute command goes through GetOrderParameters, PlaceOrder's
 * confirmation dialogs and a background task that submits the order directly or through a placing
 * strategy. Derived classes supply the multi-bracket rules and the order type used for balance
 * calculation.
 */
using OrderEntryPanel.Models;
using OrderEntryPanel.Models.Misc;
using OrderEntryPanel.Models.Observables.Templates;
using OrderEntryPanel.Models.Persistence;
using OrderEntryPanel.Models.Settings;
using OrderEntryPanel.ViewControllers;
using OrderEntryPanel.ViewModels.ModelParameter;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.BusinessLayer.Modules;
using TradingPlatform.BusinessLayer.Modules.PlaceOrderStrategies;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Extensions;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace OrderEntryPanel.ViewModels
{
    /// <summary>
    /// Derived classes must implement CheckIsMultiBracketAllowed, GetIsMultiBracketAllowed and
    /// GetOrderTypeForBalanceCalculator. They can override OnPopulate, CreateOrderParameters and
    /// GetModelForBalanceCalculator to change how request parameters are built.
    /// </summary>
    public abstract class OrderEntryViewModel : BindableEntity, IOrderEntryViewModel
    {
        /// <summary>
        /// The three messages go into LockTradingText from UpdateTradingState, one for each reason
        /// trading can be locked.
        /// </summary>
        private const string TRADING_LOCKED_MESSAGE = "Trading is locked";

        private const string NO_CONNECTION_MESSAGE = "No connection";

        private const string TRADING_NOT_AVAILABLE_MESSAGE = "Trading is not available for this symbol";

        private Symbol symbol;

        private Account account;

        /// <summary>
        /// Selects which BracketsSettingsByMode entry feeds StopLossItems and TakeProfitItems; it
        /// starts, and is reset by ClearBrackets, to Single.
        /// </summary>
        private BracketsMode bracketsMode = BracketsMode.Single;

        private bool isMultiBracketAllowed;

        private IList<SlTpHolder> stopLossItems;

        private IList<SlTpHolder> takeProfitItems;

        private IList<SettingItem> additionalParameters;

        private OrderPlacingStrategyInfo placingStrategyInfo;

        private PlaceOrderSettingsStrategyWrapper strategySettingsWrapper;

        private string error;

        private bool showAccountLookup;

        private bool resetQuantityAfterPlacingOrder;

        /// <summary>
        /// Written together with lockTradingText by UpdateTradingState, so the flag and its
        /// explanation stay consistent.
        /// </summary>
        private bool isTradingLocked;
        private string lockTradingText;

        /// <summary>
        /// QuantityItem, TotalItem and BalancePercentItem are looked up by name in
        /// AdditionalParameters each time that list is replaced, so they always refer to items of
        /// the current list; QuantityItem's value also seeds DefaultQuantity in Populate.
        /// </summary>
        private protected SettingItem QuantityItem;

        private protected SettingItem TotalItem;

        private protected SettingItem BalancePercentItem;

        /// <summary>
        /// Kept here so a balance calculator created later by CreateBalanceCalculator gets the same
        /// name; the public getter reads the calculator instead, so it yields null while no
        /// calculator exists.
        /// </summary>
        private string quantityDefiningSettingName;

        private protected IBalanceCalculator BalanceCalculator;

        private bool isTradingLockedManually;

        /// <summary>
        /// Shared by every instance; GetDefaultTemplate hands out a new template built from it
        /// rather than the stored instance.
        /// </summary>
        private static OrderEntryTemplate defaultTemplate;

        [Bindable("symbol")]
        public virtual Symbol Symbol
        {
            get => this.symbol;
            set
            {
                // When SetValue reports no change, the account defaulting and OnSymbolChanged are
                // skipped, so assigning the same symbol again does nothing.
                if (!this.SetValue(ref this.symbol, value)) return;
                // During population the follow-up work is skipped; Populate rebuilds the
                // calculator and lock state itself once the whole model is applied.
                if (this.IsPopulatingNow) return;
                // An account from another connection cannot trade the new symbol, so it is
                // replaced by the symbol's default account, with the current account passed in.
                // Assigning Account here runs OnAccountChanged before OnSymbolChanged.
                if (this.Symbol != null && (this.Account == null || this.Account.ConnectionId != this.Symbol.ConnectionId))
                    this.Account = this.Symbol.GetDefaultAccount(this.Account);

                this.OnSymbolChanged();
            }
        }

        [Bindable("account")]
        public Account Account
        {
            get => this.account;
            set
            {
                if (!this.SetValue(ref this.account, value)) return;
                // Like Symbol, account reactions are suppressed while populating.
                if (this.IsPopulatingNow) return;
                this.OnAccountChanged();
            }
        }

        [Bindable("bracketMode")]
        public BracketsMode BracketsMode
        {
            get => this.bracketsMode;
            set
            {
                if (!this.SetValue(ref this.bracketsMode, value)) return;
                // Switching mode loads the lists saved for the new mode; the StopLossItems and
                // TakeProfitItems setters then write copies of them back into that same entry.
                this.StopLossItems = this.BracketsSettingsByMode[this.BracketsMode].StopLossItems;
                this.TakeProfitItems = this.BracketsSettingsByMode[this.BracketsMode].TakeProfitItems;
            }
        }

        [Bindable("isMultiBracketAllowed")]
        protected bool IsMultiBracketAllowed
        {
            get => this.isMultiBracketAllowed;
            set => this.SetValue(ref this.isMultiBracketAllowed, value);
        }

        [Bindable("stopLossItems")]
        public IList<SlTpHolder> StopLossItems
        {
            get => this.stopLossItems;
            set
            {
                if (!this.SetValue(ref this.stopLossItems, value)) return;
                // A copy is stored per mode, so the saved mode settings never share the list
                // instance held by this property. The balance calculator is repopulated because
                // Risk visibility depends on whether a stop loss exists.
                this.BracketsSettingsByMode[this.BracketsMode].StopLossItems = new List<SlTpHolder>(this.StopLossItems);
                this.PopulateBalanceCalculator();
            }
        }

        [Bindable("takeProfitItems")]
        public IList<SlTpHolder> TakeProfitItems
        {
            get => this.takeProfitItems;
            set
            {
                if (!this.SetValue(ref this.takeProfitItems, value)) return;
                // Unlike stop loss, a take-profit change does not repopulate the balance
                // calculator.
                this.BracketsSettingsByMode[this.BracketsMode].TakeProfitItems = new List<SlTpHolder>(this.TakeProfitItems);
            }
        }

        [Bindable("additionalParameters")]
        public virtual IList<SettingItem> AdditionalParameters
        {
            get => this.additionalParameters;
            set
            {
                if (!this.SetValue(ref this.additionalParameters, value)) return;
                // The Quantity, Total and Balance percent references are refreshed even during
                // population, so they never point into a replaced list.
                this.UpdateParticularSettingItems();
                if (this.IsPopulatingNow) return;
                this.OnAdditionalParametersChanged();
            }
        }

        [Bindable("orderPlacingStrategy")]
        public OrderPlacingStrategyInfo PlacingStrategyInfo
        {
            get => this.placingStrategyInfo;
            set
            {
                // Kept so a declined Local SL/TP confirmation can restore the strategy that was
                // active before.
                var prevValue = this.placingStrategyInfo;

                // The new value is stored before the dialog is shown; only a non-Yes answer in the
                // callback puts the previous value back.
                this.SetValue(ref this.placingStrategyInfo, value);

                // Clearing the strategy needs no confirmation or obsolescence check.
                if (this.placingStrategyInfo == null)
                    return;

                // LocalOrdersApplied is static, so after one Yes in any instance the Local SL/TP
                // prompt is not shown again for any instance.
                if (!LocalOrdersApplied && value != null && value.Name == "Local SL/TP")
                {
                    var confirmationParameters = new MessageBoxParameters
                    {
                        Message = "Before using this functionality, we insist that you read and understand the Local orders <a class='link' href='https://docs.example/trading-panels/order-entry/order-placing-strategies/local-sl-tp' target='_blank'>documentation</a> <br><br>Do you understand how to use Local orders and agree with all trading risks caused by using them?",
                        Buttons = MessageBoxButton.YesNo,
                        AllowShowNextTime = false,
                        NotShowNextTime = false,
                        Callback = (result) =>
                        {
                            if (result != MessageBoxResult.Yes)
                            {
                                this.SetValue(ref this.placingStrategyInfo, prevValue);
                                return;
                            }
                            LocalOrdersApplied = true;
                        }
                    };

                    Application.Instance.Notifications.ShowMessageBox(confirmationParameters);
                }

                // Runs whatever the Local SL/TP dialog's outcome, so an obsolete strategy is
                // reported as soon as it is chosen.
                this.NotifyStrategyIsObsolete(this.placingStrategyInfo);
            }
        }

        [Bindable("orderPlacingStrategySettingsWrapper")]
        public PlaceOrderSettingsStrategyWrapper StrategySettingsWrapper
        {
            get => this.strategySettingsWrapper;
            set => this.SetValue(ref this.strategySettingsWrapper, value);
        }

        /// <summary>
        /// A non-empty error blocks OnExecute and is shown to the user instead of placing the
        /// order.
        /// </summary>
        [Bindable("error")]
        private string Error
        {
            get => this.error;
            set => this.SetValue(ref this.error, value);
        }

        [Bindable("showAccountLookup")]
        public bool ShowAccountLookup
        {
            get => this.showAccountLookup;
            set => this.SetValue(ref this.showAccountLookup, value);
        }

        [Bindable("resetQuantity")]
        private bool ResetQuantityAfterPlacingOrder
        {
            get => this.resetQuantityAfterPlacingOrder;
            set => this.SetValue(ref this.resetQuantityAfterPlacingOrder, value);
        }

        [Bindable("isTradingLocked")]
        public bool IsTradingLocked
        {
            get => this.isTradingLocked;
            set => this.SetValue(ref this.isTradingLocked, value);
        }

        [Bindable("tradingLockedText")]
        public string LockTradingText
        {
            get => this.lockTradingText;
            set => this.SetValue(ref this.lockTradingText, value);
        }

        /// <summary>
        /// Both commands are created once in the constructor and bound by name to the view.
        /// </summary>
        [Bindable("orderSettingsChangedCommand")]
        private ICommand OrderSettingsChangedCommand { get; }

        [Bindable("command")]
        private ICommand ExecuteCommand { get; }

        /// <summary>
        /// The getter builds a new list on each read. The setter looks items up by the same names,
        /// "showAccountLookup" and "resetQuantity", and keeps the current value for any name that
        /// is missing.
        /// </summary>
        public virtual IList<SettingItem> Settings
        {
            get => new List<SettingItem>
            {
                new SettingItemBoolean("showAccountLookup", this.ShowAccountLookup)
                {
                    Text = loc._("Show account lookup"),
                    SortIndex = 1000
                },
                new SettingItemBoolean("resetQuantity", this.ResetQuantityAfterPlacingOrder)
                {
                    Text = loc._("Reset quantity to default after an order was placed"),
                    SortIndex = 1200
                }
            };
            set
            {
                this.ShowAccountLookup = value.GetValueOrDefault(this.ShowAccountLookup, "showAccountLookup");
                this.ResetQuantityAfterPlacingOrder = value.GetValueOrDefault(this.ResetQuantityAfterPlacingOrder, "resetQuantity");
            }
        }

        /// <summary>
        /// Captured from QuantityItem at the end of Populate and written back to the Quantity
        /// setting after an order is placed when ResetQuantityAfterPlacingOrder is on.
        /// </summary>
        internal double DefaultQuantity { get; set; }

        public string QuantityDefiningSettingName
        {
            get => this.BalanceCalculator?.QuantityDefiningSettingName;
            private set
            {
                this.quantityDefiningSettingName = value;
                if (this.BalanceCalculator != null)
                    this.BalanceCalculator.QuantityDefiningSettingName = this.quantityDefiningSettingName;
            }
        }

        /// <summary>
        /// Unchanged values are ignored; any real change recomputes the lock state immediately.
        /// </summary>
        internal bool IsTradingLockedManually
        {
            get => this.isTradingLockedManually;
            set
            {
                if (this.isTradingLockedManually == value) return;
                this.isTradingLockedManually = value;
                this.UpdateTradingState();
            }
        }

        /// <summary>
        /// Checked by the Symbol, Account and AdditionalParameters setters, OnTimerTick and
        /// CalculateBalance. Nothing in this class sets it, so callers must set and clear it around
        /// bulk updates.
        /// </summary>
        public bool IsPopulatingNow { get; set; }

        internal OrderEntryPriceApplyingBehavior PriceApplyingBehavior { get; set; }

        public string SendingSource { get; set; }
        /// <summary>
        /// Static, so the Local SL/TP acknowledgement covers all instances for the life of the
        /// process.
        /// </summary>
        internal static bool LocalOrdersApplied { get; set; }

        /// <summary>
        /// Holds one entry for every BracketsMode value, created in the constructor and again in
        /// ClearBrackets, so indexing by any defined mode finds an entry.
        /// </summary>
        internal IDictionary<BracketsMode, BracketsSettings> BracketsSettingsByMode { get; }

        internal static bool IsDefaultTemplateExists => OrderEntryViewModel.defaultTemplate != null;

        /// <summary>
        /// Callers should check IsDefaultTemplateExists first, as OnSymbolChanged does.
        /// </summary>
        internal static OrderEntryTemplate GetDefaultTemplate() => new OrderEntryTemplate(OrderEntryViewModel.defaultTemplate);

        /// <summary>
        /// Quick-button fields left empty in the incoming template are filled in place from the
        /// previous default. For example, an old default with QuantityQuickButtons set and a new
        /// template with it empty gives a stored template that keeps the old buttons.
        /// </summary>
        internal static void SetDefaultTemplate(OrderEntryTemplate template)
        {
            if (OrderEntryViewModel.defaultTemplate != null)
            {
                if (string.IsNullOrEmpty(template.QuantityQuickButtons) && !string.IsNullOrEmpty(OrderEntryViewModel.defaultTemplate.QuantityQuickButtons))
                    template.QuantityQuickButtons = OrderEntryViewModel.defaultTemplate.QuantityQuickButtons;

                if (string.IsNullOrEmpty(template.QuickButtonsMode) && !string.IsNullOrEmpty(OrderEntryViewModel.defaultTemplate.QuickButtonsMode))
                    template.QuickButtonsMode = OrderEntryViewModel.defaultTemplate.QuickButtonsMode;
            }

            OrderEntryViewModel.defaultTemplate = template;
        }

        protected OrderEntryViewModel()
        {
            // The dictionary must be filled before StopLossItems and TakeProfitItems are assigned
            // below, because their setters write into the entry for the current mode.
            this.BracketsSettingsByMode = new Dictionary<BracketsMode, BracketsSettings>();
            foreach (BracketsMode mode in Enum.GetValues<BracketsMode>())
                this.BracketsSettingsByMode[mode] = new BracketsSettings();

            this.OrderSettingsChangedCommand = new BindingCommand(this.OnOrderSettingsChanged);
            this.ExecuteCommand = new BindingCommand(this.OnExecute);

            this.StopLossItems = new List<SlTpHolder>();
            this.TakeProfitItems = new List<SlTpHolder>();

            this.ShowAccountLookup = true;
            this.SendingSource = "OE";
            this.PriceApplyingBehavior = OrderEntryPriceApplyingBehavior.MarketPrice;

            // These subscriptions on the Core singleton are removed only in Dispose; until then
            // the singleton keeps this instance reachable through its handlers.
            Core.Instance.OnTradingStatusChanged += this.CoreOnTradingStatusChanged;
            Core.Instance.CustomAccountPropertiesProvider.ParametersChanged += this.UpdateTradingState;
        }

        public void Populate(OrderEntryModel model)
        {
            // Every exception, including the argument checks below, is logged and swallowed, so a
            // null model or null OrderParameters leaves only a log entry.
            try
            {
                if (model == null)
                    throw new ArgumentNullException(nameof(model));

                if (model.OrderParameters == null)
                    throw new ArgumentNullException(nameof(model.OrderParameters));

                // The caller's model is modified: a mismatched account is replaced by the symbol's
                // default account before OnPopulate uses it.
                if (model.OrderParameters.Symbol != null && model.OrderParameters.Account != null && model.OrderParameters.Symbol.ConnectionId != model.OrderParameters.Account.ConnectionId)
                    model.OrderParameters.Account = model.OrderParameters.Symbol.GetDefaultAccount();

                this.OnPopulate(model);

                // The calculator is rebuilt after the model is applied so it uses the final
                // symbol, account and order type.
                this.CreateBalanceCalculator(this.GetOrderTypeForBalanceCalculator());

                this.PopulateBalanceCalculator();

                // The explicit cast unboxes, so a Value that is not a boxed double throws and ends
                // in the catch below, skipping UpdateTradingState.
                if (this.QuantityItem?.Value != null)
                    this.DefaultQuantity = (double)this.QuantityItem.Value;

                this.UpdateTradingState();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        private protected virtual void OnPopulate(OrderEntryModel model)
        {
            try
            {
                // requestParameters is the caller's object; the Clear calls below empty its
                // bracket lists in place.
                var requestParameters = model.OrderParameters;

                this.Symbol = requestParameters.Symbol;
                this.Account = requestParameters.Account;

                // Without both a symbol and an account, brackets and strategy are left as they
                // were, though Symbol and Account have already been assigned.
                if (this.Symbol == null || this.Account == null)
                    return;

                if (model.BracketsParameters != null)
                {
                    // Multiple mode is applied only if the derived class allows it for this
                    // symbol, account and order type; otherwise the current mode stays.
                    if (model.BracketsParameters.BracketsMode == BracketsMode.Multiple)
                    {
                        if (this.GetIsMultiBracketAllowed(requestParameters.Symbol, requestParameters.Account, requestParameters.OrderType))
                        {
                            this.BracketsMode = model.BracketsParameters.BracketsMode;
                        }
                    }
                    else
                    {
                        this.BracketsMode = model.BracketsParameters.BracketsMode;
                    }
                }

                // Brackets that pass the "Allow SL" rule are copied per mode. Otherwise stop
                // losses are emptied in the request and in both modes, and the later StopLossItems
                // assignment then shows an empty list.
                if (model.BracketsParameters != null && this.IsBracketsAllowed(requestParameters, requestParameters.StopLossItems, "Allow SL"))
                {
                    if (model.BracketsParameters.SingleBracketsSettings?.StopLossItems != null)
                        this.BracketsSettingsByMode[BracketsMode.Single].StopLossItems = new List<SlTpHolder>(model.BracketsParameters.SingleBracketsSettings.StopLossItems);

                    if (model.BracketsParameters.MultipleBracketsSettings?.StopLossItems != null)
                        this.BracketsSettingsByMode[BracketsMode.Multiple].StopLossItems = new List<SlTpHolder>(model.BracketsParameters.MultipleBracketsSettings.StopLossItems);
                }
                else
                {
                    requestParameters.StopLossItems.Clear();
                    this.BracketsSettingsByMode[BracketsMode.Single].StopLossItems.Clear();
                    this.BracketsSettingsByMode[BracketsMode.Multiple].StopLossItems.Clear();
                }

                // Same handling for take profits under the "Allow TP" rule.
                if (model.BracketsParameters != null && this.IsBracketsAllowed(requestParameters, requestParameters.TakeProfitItems, "Allow TP"))
                {
                    if (model.BracketsParameters.SingleBracketsSettings?.TakeProfitItems != null)
                        this.BracketsSettingsByMode[BracketsMode.Single].TakeProfitItems = new List<SlTpHolder>(model.BracketsParameters.SingleBracketsSettings.TakeProfitItems);

                    if (model.BracketsParameters.MultipleBracketsSettings?.TakeProfitItems != null)
                        this.BracketsSettingsByMode[BracketsMode.Multiple].TakeProfitItems = new List<SlTpHolder>(model.BracketsParameters.MultipleBracketsSettings.TakeProfitItems);
                }
                else
                {
                    requestParameters.TakeProfitItems.Clear();
                    this.BracketsSettingsByMode[BracketsMode.Single].TakeProfitItems.Clear();
                    this.BracketsSettingsByMode[BracketsMode.Multiple].TakeProfitItems.Clear();
                }

                // These setters store copies of the request lists into the current mode's entry,
                // so for the active mode the request's lists replace what was copied from
                // BracketsParameters above.
                this.StopLossItems = requestParameters.StopLossItems;
                this.TakeProfitItems = requestParameters.TakeProfitItems;
                // Going through the setter means a Local SL/TP strategy can trigger its
                // confirmation dialog and the obsolescence notice here.
                this.PlacingStrategyInfo = model.PlacingStrategyParameters?.PlacingStrategyInfo;

                // Strategy settings are applied only when a wrapper already exists; missing
                // settings become an empty list.
                if (this.StrategySettingsWrapper != null)
                    this.StrategySettingsWrapper.Settings = model.PlacingStrategyParameters?.PlacingStrategySettings ?? new List<SettingItem>();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        internal virtual void PopulateTemplate(OrderEntryTemplate template)
        {
            // Templates without a symbol are ignored entirely.
            var requestParameters = template?.OrderEntryModel?.OrderParameters;
            if (requestParameters?.Symbol == null)
                return;

            // We assign the account to the template parameters from the current OE account
            requestParameters.Account = this.Account ?? requestParameters.Symbol?.GetDefaultAccount(requestParameters.Account);

            // Deleted business objects are swapped for current ones, looked up again from their
            // info, before they are used to build settings.
            if (requestParameters.Symbol is { State: BusinessObjectState.Deleted })
                requestParameters.Symbol = Core.Instance.GetSymbol(requestParameters.Symbol.CreateInfo());
            if (requestParameters.Account is { State: BusinessObjectState.Deleted })
                requestParameters.Account = Core.Instance.GetAccount(requestParameters.Account.CreateInfo());

            // If the template's order type yields no settings, the first order type of the
            // symbol's connection is tried. A template whose order type id no longer exists still
            // loads with that fallback type.
            var orderTypeSettings = this.GetOrderTypeParameters(requestParameters);
            if (orderTypeSettings == null)
            {
                requestParameters.OrderTypeId = requestParameters.Symbol?.Connection?.BusinessObjects?.OrderTypes?.FirstOrDefault()?.Id;
                orderTypeSettings = this.GetOrderTypeParameters(requestParameters);
            }

            // Values saved in the template are merged into freshly built settings, so the list
            // follows the current order type while keeping matching saved values.
            if (orderTypeSettings != null && orderTypeSettings.Any())
            {
                orderTypeSettings.UpdateValues(requestParameters.AdditionalParameters);
                requestParameters.AdditionalParameters = orderTypeSettings;
            }
            // An empty name in the template keeps the current quantity-defining setting.
            if (!string.IsNullOrEmpty(template.QuantityDefiningSettingName))
                this.QuantityDefiningSettingName = template.QuantityDefiningSettingName;

            this.Populate(template.OrderEntryModel);
        }

        /// <summary>
        /// Returns null when no order type id is set; callers treat that as "try another order
        /// type".
        /// </summary>
        private protected virtual IList<SettingItem> GetOrderTypeParameters(OrderRequestParameters model)
        {
            if (string.IsNullOrEmpty(model.OrderTypeId))
                return null;

            // For non-native symbols the order type is resolved by id on the symbol's connection;
            // for native symbols the model's own OrderType is used.
            var orderType = model.Symbol.SymbolType != SymbolType.Native
                ? Core.Instance.GetOrderType(model.OrderTypeId, model.Symbol.ConnectionId)
                : model.OrderType;

            return orderType?.GetOrderSettings(model, new FormatSettings { DisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(model.Symbol.SymbolType) });
        }

        /// <summary>
        /// Ticks are ignored during population so the calculator is not driven with a half-applied
        /// state.
        /// </summary>
        public virtual void OnTimerTick()
        {
            if (this.IsPopulatingNow)
                return;

            this.BalanceCalculator?.OnTimerTick();
        }

        public OrderEntryModel GetModel()
        {
            // The per-mode BracketsSettings objects are the ones held in BracketsSettingsByMode,
            // not copies; only the strategy settings are deep-copied.
            var model = new OrderEntryModel
            {
                OrderParameters = this.GetOrderParameters(),
                BracketsParameters = new OrderEntryBracketsParameters
                {
                    BracketsMode = this.BracketsMode,
                    SingleBracketsSettings = this.BracketsSettingsByMode[BracketsMode.Single],
                    MultipleBracketsSettings = this.BracketsSettingsByMode[BracketsMode.Multiple],
                }
            };

            if (this.PlacingStrategyInfo != null)
            {
                model.PlacingStrategyParameters = new OrderEntryPlacingStrategyParameters
                {
                    PlacingStrategyInfo = this.PlacingStrategyInfo,
                    PlacingStrategySettings = this.StrategySettingsWrapper?.Settings?.DeepCopy()?.ToList()
                };
            }

            return model;
        }

        public virtual OrderRequestParameters GetOrderParameters()
        {
            // Symbol, account and additional parameters are set on the new request before the
            // bracket lists are appended.
            var requestParameters = this.CreateOrderParameters();
            requestParameters.Symbol = this.Symbol;
            requestParameters.Account = this.Account;
            // The settings are deep-copied, so changing the request does not touch the bound
            // items; a null list becomes an empty one.
            requestParameters.AdditionalParameters = this.AdditionalParameters?.DeepCopy()?.ToList() ?? new List<SettingItem>();
            requestParameters.SendingSource = this.SendingSource;
            requestParameters.QuantityDefinitionSettingName = this.QuantityDefiningSettingName;
            
            if (this.StopLossItems != null)
                requestParameters.StopLossItems.AddRange(this.StopLossItems);
            if (this.TakeProfitItems != null)
                requestParameters.TakeProfitItems.AddRange(this.TakeProfitItems);

            // When quantities are not displayed in lots, the quantity is divided by LotSize; for
            // example 500 with LotSize 100 becomes 5.
            if (this.Symbol != null && !Application.Instance.NeedDisplayQuantityInLots(this.Symbol.SymbolType))
                requestParameters.Quantity /= this.Symbol.LotSize;

            return requestParameters;
        }

        /// <summary>
        /// PlaceOrderAction casts with "as" to PlaceOrderRequestParameters, so an override
        /// returning another type reaches it as null.
        /// </summary>
        private protected virtual OrderRequestParameters CreateOrderParameters() => new PlaceOrderRequestParameters();

        /// <summary>
        /// Removes both Core subscriptions made in the constructor and disposes the balance
        /// calculator. After this, QuantityDefiningSettingName reads null.
        /// </summary>
        public virtual void Dispose()
        {
            Core.Instance.OnTradingStatusChanged -= this.CoreOnTradingStatusChanged;
            Core.Instance.CustomAccountPropertiesProvider.ParametersChanged -= this.UpdateTradingState;
            this.BalanceCalculator?.Dispose();
            this.BalanceCalculator = null;
        }

        private protected virtual void OnSymbolChanged()
        {
            // The template gets the current symbol, so the Symbol assignment inside OnPopulate
            // sees no change and does not re-enter this method.
            if (IsDefaultTemplateExists)
            {
                if (this.Symbol != null && this.Symbol.State != BusinessObjectState.Deleted)
                {
                    var template = GetDefaultTemplate();
                    template.OrderEntryModel.OrderParameters.Symbol = this.Symbol;
                    template.OrderEntryModel.OrderParameters.Account = this.Symbol.GetDefaultAccount(template.OrderEntryModel.OrderParameters.Account);
                    // We apply a template only when the symbol changes to an existing one. In this case, the Populate method will be called.
                    this.PopulateTemplate(template);
                }
            }

            // The calculator and lock state are rebuilt here even when PopulateTemplate already
            // did so through Populate.
            this.CheckIsMultiBracketAllowed();

            this.CreateBalanceCalculator(this.GetOrderTypeForBalanceCalculator());

            this.PopulateBalanceCalculator();

            // ClearBrackets runs after any template was applied, so brackets from the default
            // template do not survive a symbol change.
            this.ClearBrackets();
            this.UpdateTradingState();
        }

        /// <summary>
        /// Unlike a symbol change, an account change keeps the current brackets.
        /// </summary>
        private protected virtual void OnAccountChanged()
        {
            this.CheckIsMultiBracketAllowed();

            this.CreateBalanceCalculator(this.GetOrderTypeForBalanceCalculator());

            this.PopulateBalanceCalculator();

            this.UpdateTradingState();
        }

        private protected virtual void OnAdditionalParametersChanged()
        {
            this.PopulateBalanceCalculator();
        }

        private protected virtual void OnOrderSettingsChanged(object parameter)
        {
            // Only notifications coming from a setting item controller are handled; any other
            // parameter is ignored.
            if (!(parameter is SettingItemViewController controller))
                return;

            var settingItem = controller.SettingItem;

            object value = settingItem.Value;
            // Expiration values are converted from the selected time zone to UTC before being
            // stored, so the stored value is in UTC.
            if (settingItem.Name == "Expiration" && settingItem.Value is DateTime dt)
                value = dt.FromSelectedTimeZoneToUtc();

            this.AdditionalParameters?.UpdateItemValue(settingItem.Name, value);

            // The calculator is told which setting changed, so it can recalculate the others from
            // that one.
            this.CalculateBalance(settingItem.Name);
            this.CallOnPropertyChanged(settingItem);
        }

        private protected virtual void CallOnPropertyChanged(SettingItem changedItem)
        {
            // Changes whose reason is FromModel raise no AdditionalParameters notification;
            // changes for any other reason do.
            if (changedItem.ValueChangingReason != SettingItemValueChangingReason.FromModel)
                this.OnPropertyChanged("AdditionalParameters");
        }

        public virtual void OnNeedUpdateSettings()
        { }

        private void CoreOnTradingStatusChanged(TradingStatus tradingStatus)
        {
            this.UpdateTradingState();
        }

        /// <summary>
        /// Bound to ExecuteCommand; a pending Error stops placement here before any request is
        /// built.
        /// </summary>
        private void OnExecute(object obj)
        {
            if (!string.IsNullOrEmpty(this.Error))
            {
                Application.Instance.Notifications.ShowError(this.Error);
                return;
            }

            var requestParameters = this.GetOrderParameters();

            this.PlaceOrder(requestParameters);
        }

        /// <summary>
        /// Returns false only for an invalid request; true means the confirmation flow started, not
        /// that the order was sent.
        /// </summary>
        internal virtual bool PlaceOrder(OrderRequestParameters requestParameters, Action onSuccessCallback = null)
        {
            if (!requestParameters.IsValid())
                return false;

            // If the order type returns an empty confirmation text, ShowConfirmation returns
            // without calling back and nothing is placed.
            this.ShowConfirmation(requestParameters.OrderType.GetConfirmMessage(requestParameters, new FormatSettings { DisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(requestParameters.Symbol.SymbolType) }), (result) =>
            {
                if (result != MessageBoxResult.Yes)
                    return;

                // A second confirmation is asked for only when strategies of the same name are
                // already running for this symbol and account.
                var sameLaunchedStrategiesCount = this.GetSameLaunchedStrategiesCount();
                if (sameLaunchedStrategiesCount > 0)
                {
                    Application.Instance.Notifications.ShowConfirmation($"There are {sameLaunchedStrategiesCount} already launched strategies for selected symbol and account. Are you sure you want to launch another one?", result =>
                    {
                        if (result != MessageBoxResult.Yes)
                            return;

                        PlaceOrderInner();
                    }, "ConfirmMultiplePlaceOrderStrategies");
                }
                else
                {
                    PlaceOrderInner();
                }
            }, "ConfirmOrderPlacement");

            void PlaceOrderInner()
            {
                // The order is sent on a thread pool task; a token cancelled before start keeps it
                // from running. onSuccessCallback fires as soon as the task is queued, not when
                // the order succeeds.
                _ = Task.Run(() => this.PlaceOrderAction(requestParameters as PlaceOrderRequestParameters), requestParameters.CancellationToken);
                onSuccessCallback?.Invoke();
            }
            
            return true;
        }

        private void PlaceOrderAction(PlaceOrderRequestParameters requestParameters)
        {
            try
            {
                // The strategy, symbol and settings are read from this instance when the task
                // runs, not from the request.
                if (this.PlacingStrategyInfo != null)
                {
                    bool isAllowedAllInOneStrategies = Core.Instance.RulesManager.IsAllowedBySymbol(this.Symbol, "ALLINONE_PACKAGE") ||
                                                       Core.Instance.RulesManager.IsAllowedBySymbol(this.Symbol, "PREMIUM_PACKAGE");

                    // The licence error is raised only when none of the five licence rules exists
                    // and the symbol is not allowed the all-in-one or premium packages.
                    if (Core.Instance.Licences.GetLicenceRuleItem("PREMIUM_PACKAGE") == null &&
                        Core.Instance.Licences.GetLicenceRuleItem("CRYPTO_PACKAGE") == null &&
                        Core.Instance.Licences.GetLicenceRuleItem("MULTI_ASSET_PACKAGE") == null &&
                        Core.Instance.Licences.GetLicenceRuleItem("BASIC_PACKAGE") == null &&
                        Core.Instance.Licences.GetLicenceRuleItem("ALLINONE_PACKAGE") == null && !isAllowedAllInOneStrategies)
                    {
                        Core.Instance.Licences.OnLicenceCheckError($"Your license doesn't allow using Order Placing Strategies", string.Empty);
                        return;
                    }

                    this.NotifyStrategyIsObsolete(this.PlacingStrategyInfo);

                    var strategy = Core.Instance.OrderPlacingStrategies.CreateStrategy(this.PlacingStrategyInfo);
                    // The strategy receives the wrapper's live settings list, not a copy.
                    strategy.Settings = this.StrategySettingsWrapper?.Settings ?? new List<SettingItem>();

                    var result = strategy.PlaceOrder(requestParameters);
                    if (result != null && result.Status == TradingOperationResultStatus.Failure)
                        Application.Instance.Notifications.ShowTradingError(result.Message);
                }
                else
                {
                    var result = Core.Instance.PlaceOrder(requestParameters);
                    if (result != null && result.Status == TradingOperationResultStatus.Failure)
                        Application.Instance.Notifications.ShowTradingError(result.Message);
                }

                // The quantity reset runs 500 ms later in a continuation, outside this try block.
                if (this.ResetQuantityAfterPlacingOrder)
                    Task.Delay(500).ContinueWith(_ => this.AdditionalParameters.UpdateItemValue("Quantity", this.DefaultQuantity));
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        private int GetSameLaunchedStrategiesCount()
        {
            if (this.PlacingStrategyInfo == null)
                return 0;

            // Counts strategies with the same name that are still executing and whose last request
            // used the current symbol and account.
            return Core.Instance.OrderPlacingStrategies.Created.Count(s => s.Name == this.PlacingStrategyInfo.Name &&
                                                                           s.State == OrderPlacingStrategyState.Executing &&
                                                                           s.LastPlaceRequest.Symbol == this.Symbol &&
                                                                           s.LastPlaceRequest.Account == this.Account);
        }

        private void UpdateTradingState()
        {
            // Checks run in priority order: no connection, then lock, then no account. An empty
            // connection list also counts as no connection, because All is true for an empty
            // sequence.
            if (Core.Instance.Connections.All.All(c => c.State != ConnectionState.Connected))
            {
                this.IsTradingLocked = true;
                this.LockTradingText = NO_CONNECTION_MESSAGE;
                return;
            }

            // A global trading status other than Allowed, a manual lock or a locked account all
            // show the same locked message.
            if (Core.Instance.TradingStatus != TradingStatus.Allowed || this.IsTradingLockedManually || this.Account?.IsLocked() == true)
            {
                this.IsTradingLocked = true;
                this.LockTradingText = TRADING_LOCKED_MESSAGE;
                return;
            }
            
            // With a connection and trading allowed but no account selected, the symbol is
            // reported as not tradable.
            if (this.Account is null)
            {
                this.IsTradingLocked = true;
                this.LockTradingText = TRADING_NOT_AVAILABLE_MESSAGE;
                return;
            }

            this.IsTradingLocked = false;
            this.LockTradingText = string.Empty;
        }

        internal void ShowConfirmation(string confirmationText, MessageBoxCallback callback, string relatedSettingItem = null)
        {
            // With empty text the callback is never invoked, so the caller's follow-up action does
            // not run.
            if (string.IsNullOrEmpty(confirmationText))
                return;

            if (string.IsNullOrEmpty(relatedSettingItem))
            {
                try
                {
                    var confirmationParameters = new MessageBoxParameters
                    {
                        Message = confirmationText,
                        Buttons = MessageBoxButton.YesNo,
                        AllowShowNextTime = false,
                        NotShowNextTime = false,
                        Callback = callback
                    };

                    Application.Instance.Notifications.ShowMessageBox(confirmationParameters);
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }
            else
            {
                // When the related setting is true, the dialog offers a "don't show again" choice;
                // the answer is saved as the inverse of NotShowNextTime. Any other value,
                // including false or null, skips the dialog and answers Yes.
                var confirmationValue = Application.Instance.Settings.GetSettingValue(relatedSettingItem);
                if (confirmationValue is true)
                {
                    try
                    {
                        var confirmationParameters = new MessageBoxParameters
                        {
                            Message = confirmationText,
                            Buttons = MessageBoxButton.YesNo,
                            AllowShowNextTime = true,
                            NotShowNextTime = false
                        };

                        confirmationParameters.Callback = (result) =>
                        {
                            Application.Instance.Settings.SetSettingValue(relatedSettingItem, !confirmationParameters.NotShowNextTime);
                            callback?.Invoke(result);
                        };

                        Application.Instance.Notifications.ShowMessageBox(confirmationParameters);
                    }
                    catch (Exception ex)
                    {
                        Core.Instance.Loggers.Log(ex);
                    }
                }
                else
                {
                    callback.Invoke(MessageBoxResult.Yes);
                }
            }
        }

        private void CalculateBalance(string changedSettingName)
        {
            // Skipped during population; Populate calls PopulateBalanceCalculator itself
            // afterwards.
            if (this.IsPopulatingNow) return;

            try
            {
                // A fresh request is built for each change, so the calculator always sees the
                // current symbol, account, brackets and settings.
                this.BalanceCalculator?.OnOrderSettingChanged(changedSettingName, this.GetModelForBalanceCalculator());
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        private protected virtual void UpdateParticularSettingItems()
        {
            this.QuantityItem = this.AdditionalParameters.GetItemByName("Quantity");
            this.TotalItem = this.AdditionalParameters.GetItemByName("Total");
            this.BalancePercentItem = this.AdditionalParameters.GetItemByName("Balance percent");
        }

        private protected virtual void PopulateBalanceCalculator()
        {
            var requestParameters = this.GetModelForBalanceCalculator();
            if (requestParameters == null)
                return;

            // Risk and Risk percent are only shown when the built request has a stop loss.
            var riskItem = this.AdditionalParameters?.GetItemByName("Risk");
            var riskPercentItem = this.AdditionalParameters?.GetItemByName("Risk percent");
            if (riskItem != null)
                riskItem.Visible = requestParameters.StopLoss != null;
            if (riskPercentItem != null)
                riskPercentItem.Visible = requestParameters.StopLoss != null;

            // The calculator gets an array snapshot of the settings list together with the request
            // built above.
            this.BalanceCalculator?.Populate(this.AdditionalParameters.ToArray(), requestParameters);
        }

        private protected void CreateBalanceCalculator(OrderType orderType)
        {
            // The old calculator is disposed before replacement. If the order type or its factory
            // is missing, no calculator exists afterwards and the balance calls become no-ops.
            this.BalanceCalculator?.Dispose();

            this.BalanceCalculator = orderType?.BalanceCalculatorFactory?.Invoke(this.Symbol, this.Account);
            // The stored quantity-defining name is carried over to the new calculator.
            if (this.BalanceCalculator != null && !string.IsNullOrEmpty(this.quantityDefiningSettingName))
            {
                this.BalanceCalculator.QuantityDefiningSettingName = this.quantityDefiningSettingName;
            }
        }

        private protected virtual OrderRequestParameters GetModelForBalanceCalculator() => this.GetOrderParameters();

        private void ClearBrackets()
        {
            // These setters write into the current mode's entry, which is replaced just below, so
            // only the new empty settings remain.
            this.StopLossItems = new List<SlTpHolder>();
            this.TakeProfitItems = new List<SlTpHolder>();

            foreach (BracketsMode mode in Enum.GetValues<BracketsMode>())
                this.BracketsSettingsByMode[mode] = new BracketsSettings();

            // If the mode was Multiple, its setter loads the fresh empty Single lists; if it was
            // already Single, nothing more happens.
            this.BracketsMode = BracketsMode.Single;
        }

        /// <summary>
        /// Passes no order type, so the rule check below runs without one.
        /// </summary>
        private protected virtual bool IsBracketsAllowed(OrderRequestParameters model, IList<SlTpHolder> brackets, string ruleName) => this.IsBracketsAllowed(model.Symbol, model.Account, null, brackets, ruleName);

        private protected bool IsBracketsAllowed(Symbol symbol, Account account, OrderType orderType, IList<SlTpHolder> brackets, string ruleName)
        {
            try
            {
                // An empty list is always allowed, even when the rule itself would be denied.
                if (brackets.Count == 0)
                    return true;

                if ((orderType != null ? Core.Instance.RulesManager.IsAllowed(ruleName, account, symbol, orderType) : Core.Instance.RulesManager.IsAllowed(ruleName, account, symbol)).Status != TradingOperationStatus.Allowed)
                    return false;
                
                // More than one row needs multi-bracket permission; for example, two stop-loss
                // rows with multiple brackets disallowed return false.
                bool isAllowedMultipleBrackets = this.GetIsMultiBracketAllowed(symbol, account, orderType);
                if (brackets.Count > 1 && !isAllowedMultipleBrackets)
                    return false;

                // When the symbol's first default order type defines an SL/TP price measurement,
                // every row must use exactly that measurement.
                var priceMeasurement = symbol?.GetAlowedOrderTypes(OrderTypeUsage.Default)?.FirstOrDefault()?.SLTPPriceMeasurement;
                if (priceMeasurement.HasValue)
                {
                    foreach (var row in brackets)
                    {
                        if (row.PriceMeasurement != priceMeasurement.Value)
                            return false;
                    }
                }

                return true;
            }
            catch
            {
                // Any exception during the checks counts as not allowed.
                return false;
            }
        }

        private protected abstract void CheckIsMultiBracketAllowed();

        private protected abstract bool GetIsMultiBracketAllowed(Symbol symbol, Account account, OrderType orderType);

        private protected abstract OrderType GetOrderTypeForBalanceCalculator();

        /// <summary>
        /// Callers pass only a non-null strategy: the PlacingStrategyInfo setter returns early on
        /// null and PlaceOrderAction checks first.
        /// </summary>
        private void NotifyStrategyIsObsolete(OrderPlacingStrategyInfo strategyInfo)
        {
            if (!string.IsNullOrEmpty(strategyInfo.ObsoleteText))
                Application.Instance.Notifications.ShowError($"{strategyInfo.Name} strategy is obsolete. " + strategyInfo.ObsoleteText);
        }
    }
}

/*
 * Drives a regular order entry panel by tracking the chosen order type and the order types allowed
 * for the current symbol and account. It rebuilds the type's additional settings when the type,
 * symbol or account changes, and drops stop-loss or take-profit brackets that the new type does
 * not allow. OnPopulate loads the type list and type from a model, then merges the model's
 * additional parameters into the current ones. The symbol and account handlers refresh the type
 * before calling the base handler. When SaveAction is set, placing an order hands the model to it
 * and closes the window instead of sending the request.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace OrderEntryPanel.ViewModels
{
    /// <summary>
    /// ViewModel of the visible Order Entry Panel.
    /// VM - means ViewModel.
    /// </summary>
    public class RegularOrderEntryViewModel : OrderEntryViewModel
    {
        private OrderType orderType;
        private OrderType[] orderTypes;
        private bool showSymbolLookup;
        private bool isTradingEnabled;
        private Action<OrderEntryModel> saveAction;

        /// <summary>
        /// Order type. One of the predefined order types supported by the account
        /// </summary>
        [Bindable("orderType")]
        public OrderType OrderType
        {
            get { return orderType; }
            set
            {
                // The balance calculator is rebuilt for the incoming type before SetValue stores
                // it, and only when the value actually differs.
                if (!IsValueEquals(orderType, value))
                    CreateBalanceCalculator(value);

                if (SetValue(ref orderType, value))
                {
                    // While populating, the change handler is skipped, because OnPopulate
                    // refreshes the settings and the multi-bracket flag itself after setting the
                    // type.
                    if (IsPopulatingNow)
                        return;

                    OnOrderTypeChanged();
                }
            }
        }

        /// <summary>
        /// Represents the list of order types allowed by the current account and symbol
        /// </summary>
        [Bindable("orderTypes")]
        private protected OrderType[] OrderTypes
        {
            get => orderTypes;
            set => SetValue(ref orderTypes, value);
        }

        /// <summary>
        /// Controls whether to show symbol lookup dialog
        /// </summary>
        [Bindable("showSymbolLookup")]
        private bool ShowSymbolLookup
        {
            get => showSymbolLookup;
            set => SetValue(ref showSymbolLookup, value);
        }

        /// <summary>
        /// Is true if trading is enabled by business layer
        /// </summary>
        [Bindable("isTradingEnabled")]
        private bool IsTradingEnabled
        {
            get => isTradingEnabled;
            set => SetValue(ref isTradingEnabled, value);
        }

        [Bindable("saveAction")]
        public Action<OrderEntryModel> SaveAction
        {
            get => saveAction;
            set => SetValue(ref saveAction, value);
        }

        /// <summary>
        /// Cancels the order, closes panel
        /// </summary>
        [Bindable("cancelCommand")]
        private ICommand CancelCommand { get; }

        /// <summary>
        /// Gets or sets the list of  Trading Settings used by compound bindings for serialization/deserialization purposes
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;

                // The key must match the one read back in the setter so the option survives
                // serialization.
                settings.Add(new SettingItemBoolean("showSymbolLookup", ShowSymbolLookup)
                {
                    Text = loc._("Show symbol lookup"),
                    SortIndex = 1000
                });

                return settings;
            }

            set
            {
                base.Settings = value;
                // The current value is passed as the fallback for when the key is missing from the
                // incoming list.
                ShowSymbolLookup = value.GetValueOrDefault(ShowSymbolLookup, "showSymbolLookup");
            }
        }

        /// <summary>
        /// Basic window object
        /// </summary>
        internal INativeWindow Window { get; set; }

        protected RegularOrderEntryViewModel()
        {
            ShowSymbolLookup = true;
            CancelCommand = new BindingCommand(OnCancel);
        }

        private protected override void OnPopulate(OrderEntryModel model)
        {
            base.OnPopulate(model);

            // The type list is filled first so the model's type is set against the current allowed
            // list; settings are then built explicitly, since the setter does not run
            // OnOrderTypeChanged during population.
            OrderTypes = GetAllowedOrderTypes();
            OrderType = model.OrderParameters.OrderType;
            PopulateOrderTypeSettings();

            // If the model carries no additional parameters, the current ones are kept. If both
            // exist, a deep copy of the current list takes the model's values and replaces it.
            // Otherwise a deep copy of the model's list is used.
            if (model.OrderParameters.AdditionalParameters.Any())
            {
                if (AdditionalParameters != null && AdditionalParameters.Any())
                {
                    var parameters = AdditionalParameters.DeepCopy().ToList();
                    parameters.UpdateValues(model.OrderParameters.AdditionalParameters);
                    AdditionalParameters = parameters;
                }
                else
                {
                    AdditionalParameters = model.OrderParameters.AdditionalParameters.DeepCopy().ToList();
                }
            }

            CheckIsMultiBracketAllowed();
        }

        public override void OnTimerTick()
        {
            // Trading availability is recomputed on every tick, before the base tick logic runs.
            IsTradingEnabled = CheckIsTradingEnabled();
            base.OnTimerTick();
        }

        public override OrderRequestParameters GetOrderParameters()
        {
            var args = base.GetOrderParameters();
            args.OrderTypeId = OrderType?.Id;
            return args;
        }

        internal override bool PlaceOrder(OrderRequestParameters requestParameters, Action onSuccessCallback = null)
        {
            // With SaveAction set, the order is not sent: the model goes to the callback, the
            // window closes and true is returned. In this branch requestParameters and
            // onSuccessCallback are ignored.
            if (SaveAction != null)
            {
                SaveAction.InvokeSafely(GetModel());
                Window?.Close(PluginClosingContext.Undefined);
                return true;
            }
            else
            {
                return base.PlaceOrder(requestParameters, onSuccessCallback);
            }
        }

        private protected override void OnSymbolChanged()
        {
            // The type is refreshed before the base handler runs, so that handler already sees the
            // type list and type for the new symbol.
            PopulateOrderType();
            base.OnSymbolChanged();
        }

        private protected override void OnAccountChanged()
        {
            PopulateOrderType();
            base.OnAccountChanged();
        }

        private protected virtual void OnCancel(object obj)
        {
            Window?.Close(PluginClosingContext.Undefined);
        }

        private protected virtual void PopulateOrderType()
        {
            // The method prefers an allowed type with the same Behavior as the current one, and
            // falls back to the first allowed type. The result is null if the list is null or
            // empty. For example, if the current type's Behavior is matched by a type with another
            // Id in the new list, that type is chosen.
            var ots = OrderTypes = GetAllowedOrderTypes();

            OrderType ot = null;

            if (OrderType != null)
            {
                ot = ots?.FirstOrDefault(p => p.Behavior == OrderType.Behavior);
            }

            if (ot == null)
            {
                ot = ots?.FirstOrDefault();
            }

            // If the choice equals the current type, assigning it would not trigger
            // OnOrderTypeChanged, so the settings are rebuilt here directly.
            if (IsValueEquals(OrderType, ot))
            {
                PopulateOrderTypeSettings();
                return;
            }

            OrderType = ot;
        }

        private protected virtual void PopulateOrderTypeSettings()
        {
            // With no type selected, the additional parameters become an empty list rather than
            // null.
            if (OrderType == null)
            {
                AdditionalParameters = new List<SettingItem>();
                return;
            }

            var p = GetOrderParameters();

            IList<SettingItem> settings = null;

            try
            {
                // Any exception from building the type's settings is logged, and an empty list is
                // used instead, so the panel always receives a list.
                settings = OrderType.GetOrderSettings(p, new FormatSettings
                {
                    DisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(p.Symbol.SymbolType)
                });
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }

            PopulateOrderTypeSettings(settings ?? new List<SettingItem>());
        }

        private protected virtual void PopulateOrderTypeSettings(IList<SettingItem> settings)
        {
            if (AdditionalParameters != null)
            {
                // Values already entered in the current parameters are carried into the fresh list
                // before it replaces them.
                settings.UpdateValues(AdditionalParameters, "Side");
            }

            AdditionalParameters = settings;
        }

        private void OnOrderTypeChanged()
        {
            PopulateOrderTypeSettings();

            CheckIsMultiBracketAllowed();

            // Existing brackets are rechecked against the new type under the "Allow SL" and "Allow
            // TP" rules. A rejected set is replaced by an empty list, and an empty or null set is
            // left untouched.
            if (StopLossItems != null && StopLossItems.Any())
            {
                if (!IsBracketsAllowed(Symbol, Account, OrderType, StopLossItems, "Allow SL"))
                {
                    StopLossItems = new List<SlTpHolder>();
                }
            }

            if (TakeProfitItems != null && TakeProfitItems.Any())
            {
                if (!IsBracketsAllowed(Symbol, Account, OrderType, TakeProfitItems, "Allow TP"))
                {
                    TakeProfitItems = new List<SlTpHolder>();
                }
            }
        }

        private protected override void CheckIsMultiBracketAllowed()
        {
            IsMultiBracketAllowed = GetIsMultiBracketAllowed(Symbol, Account, OrderType);
        }

        private protected override bool GetIsMultiBracketAllowed(Symbol symbol, Account account, OrderType orderType)
        {
            // Multi-bracket orders need the symbol, account and type all present and on one
            // connection.
            if (symbol == null || account == null || orderType == null ||
                symbol.ConnectionId != account.ConnectionId ||
                symbol.ConnectionId != orderType.ConnectionId)
            {
                return false;
            }

            // Any exception from the rules manager is treated as not allowed.
            try
            {
                var status = Core.Instance.RulesManager.IsAllowed("ALLOW_MULTI_SL_TP",
                    account, symbol, orderType);

                return status.Status == TradingOperationStatus.Allowed;
            }
            catch
            {
            }

            return false;
        }

        private protected override OrderType GetOrderTypeForBalanceCalculator()
        {
            return OrderType;
        }

        /// <summary>
        /// Запрашивает у бизнес-слоя, доступна ли торговля по текущим инструменту и счету
        /// </summary>
        private bool CheckIsTradingEnabled()
        {
            if (Symbol == null || Account == null || OrderType == null)
                return false;

            // Symbols hosted by a market maker skip the connection match; all others need the
            // symbol, account and type to share one connection.
            if (Symbol.SymbolType != SymbolType.MarketMakerHosted &&
                (Symbol.ConnectionId != Account.ConnectionId || Symbol.ConnectionId != OrderType.ConnectionId))
            {
                return false;
            }

            return Symbol.IsTradingAllowed(Account);
        }

        private protected OrderType[] GetAllowedOrderTypes()
        {
            // Returns null when there is no symbol. With no account, every regular type is kept;
            // otherwise only types passing the "Allow trading" rule for this account and symbol
            // remain.
            return Symbol?.GetAlowedOrderTypes(OrderTypeUsage.Regular)?.Where(
                ot => Account == null || Core.Instance.RulesManager
                    .IsAllowed("Allow trading", Account, Symbol, ot).Status == TradingOperationStatus.Allowed).ToArray();
        }

        private protected override bool IsBracketsAllowed(OrderRequestParameters model, IList<SlTpHolder> brackets, string ruleName)
        {
            // The symbol, account and type are taken from the request parameters rather than the
            // panel's current state.
            return IsBracketsAllowed(model.Symbol, model.Account, model.OrderType, brackets, ruleName);
        }
    }
}

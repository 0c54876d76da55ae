/*
 * Builds the regular order-entry form on top of OrderEntryView: a symbol lookup, an order-type
 * drop-down, Place, Save and Cancel buttons, a buy/sell radio for the Side setting, and stop-loss
 * and take-profit brackets. Initialize creates each controller on a named browser element, and
 * BindContext links them to context properties. OnTimerTick copies the settings container's error
 * into the bindable Error, Localize sets their texts, and Dispose releases them. The context's
 * saveAction switches the form between placing a new order and editing one, and Initialize must
 * run first because every later method dereferences the controllers it creates.
 */
using System;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;
using TradingPlatform.BusinessLayer;
using OrderEntryPanel.ViewControllers.Brackets.Single;
using OrderEntryPanel.ViewControllers.Brackets.Single.Behaviors;
using OrderEntryPanel.Converters;
using OrderEntryPanel.ViewControllers;

namespace OrderEntryPanel.Views
{
    public class RegularOrderEntryView : OrderEntryView
    {
        private string error = null;
        /// <summary>
        /// Set through SetValue so that each change made in OnTimerTick can reach the binding
        /// created by Bind(this, "error").
        /// </summary>
        [Bindable("error")]
        private string Error
        {
            get => error;
            set => SetValue(ref error, value);
        }

        private SymbolLookupViewController symbolLookup;
        private DropDownViewController orderTypeDropDown;

        private protected PlaceOrderButtonViewController PlaceOrderButton;
        private protected ButtonViewController SaveButton;
        private protected ButtonViewController CancelButton;

        public string PluginFolder { get; set; }

        /// <summary>
        /// The separator shows when the base view wants it or when the symbol lookup itself is
        /// visible.
        /// </summary>
        private protected override bool IsLookupSeparatorVisible => base.IsLookupSeparatorVisible || symbolLookup.Visible;

        public override void Initialize(INativeWindow window)
        {
            base.Initialize(window);
            symbolLookup = new SymbolLookupViewController(window.Browser, "symbol_lookup");
            symbolLookup.Initialize();
            symbolLookup.Populate();
            // This handler is removed again in Dispose; keep the two in step, or the lookup's
            // event keeps holding a reference to this view.
            symbolLookup.PropertyChanged += LookupOnPropertyChanged;

            orderTypeDropDown = new DropDownViewController(window.Browser, "order_type");
            orderTypeDropDown.Initialize();
            orderTypeDropDown.Populate();

            PlaceOrderButton = new PlaceOrderButtonViewController(window.Browser, "place_order");
            PlaceOrderButton.Initialize();
            PlaceOrderButton.Populate();
            PlaceOrderButton.SkipMouseDoubleClick = false;

            SaveButton= new ButtonViewController(window.Browser, "save_order");
            SaveButton.Initialize();
            SaveButton.Populate();

            CancelButton= new ButtonViewController(window.Browser, "cancel_order");
            CancelButton.Initialize();
            CancelButton.Populate();

            // Only a setting named exactly "Side" gets a custom control, a two-option radio with
            // buy and sell classes; the factory returns null for every other setting.
            OrderTypeSettingsContainer.CustomFactory = (bindedObject, item, parentId) =>
            {
                if (item.Name == "Side")
                    return new SettingItemRadioLocalizedViewController(bindedObject, item, parentId) { ComboRadioClass = "buysell", LeftRadioClass = "buy", RightRadioClass = "sell" };

                return null;
            };
        }

        /// <summary>
        /// Stop loss and take profit share one controller type and differ only in element id and
        /// behavior object.
        /// </summary>
        private protected override IBracketViewController CreateStopLossViewController(IHtmlBindable browser)
        {
            return new ViewControllers.Brackets.Single.BracketViewController.BracketViewController(browser, "stop_loss", new StopLossBehavior());
        }

        private protected override IBracketViewController CreateTakeProfitViewController(IHtmlBindable browser)
        {
            return new ViewControllers.Brackets.Single.BracketViewController.BracketViewController(browser, "take_profit", new TakeProfitBehavior());
        }

        protected override void BindContext()
        {
            // The lookup is bound before base.BindContext, so its visibility already reflects
            // showSymbolLookup if a base binding reads IsLookupSeparatorVisible.
            Bind(symbolLookup, "visible", "showSymbolLookup").ApplyValue();
            Bind(symbolLookup, "symbol");

            base.BindContext();

            Bind(orderTypeDropDown, "selectedItem", "orderType")
             .WithConvertor(new OrderTypeToComboItemConverter()).ApplyValue();

            Bind(orderTypeDropDown, "items", "orderTypes")
             .WithConvertor(new OrderTypesToComboItemsConverter()).ApplyValue();

            Bind(PlaceOrderButton, "command").ApplyValue();
            // Visibility comes from saveAction: with null, Place order shows and Save and Cancel
            // hide; with any action set, Save and Cancel show and Place order hides, so exactly
            // one mode is on screen.
            Bind(PlaceOrderButton, "visible", "saveAction")
            .WithConvertor(new ValueConverter<Action<OrderEntryModel>>(action => action == null)).ApplyValue();
            Bind(PlaceOrderButton, "enabled", "isTradingEnabled").ApplyValue();

            // The side is read from the "Side" entry of additionalParameters and is not applied at
            // bind time.
            Bind(PlaceOrderButton, "side", "additionalParameters")
            .WithConvertor(new OrderSettingsToValueConverter<Side>("Side"));

            Bind(SaveButton, "visible", "saveAction")
                .WithConvertor(new ValueConverter<Action<OrderEntryModel>>(action => action != null)).ApplyValue();
            Bind(SaveButton, "enabled", "isTradingEnabled").ApplyValue();
            Bind(SaveButton, "command").ApplyValue();

            Bind(CancelButton, "visible", "saveAction")
                .WithConvertor(new ValueConverter<Action<OrderEntryModel>>(action => action != null)).ApplyValue();
            Bind(CancelButton, "command", "cancelCommand").ApplyValue();

            Bind(this, "error").ApplyValue();
        }

        /// <summary>
        /// Adds the bracket's order type plus side, quantity, price and trigger price, each pulled
        /// by setting name from additionalParameters; none is applied at bind time. BindTakeProfit
        /// uses the same mapping, so change both together.
        /// </summary>
        private protected override void BindStopLoss(IBracketViewController controller)
        {
            base.BindStopLoss(controller);

            Bind(controller, "orderType");
            Bind(controller, "side", "additionalParameters")
                .WithConvertor(new OrderSettingsToValueConverter<Side>("Side"));

            Bind(controller, "quantity", "additionalParameters")
                .WithConvertor(new OrderSettingsToValueConverter<double>("Quantity"));

            Bind(controller, "price", "additionalParameters")
                .WithConvertor(new OrderSettingsToValueConverter<double>("Price"));

            Bind(controller, "triggerPrice", "additionalParameters")
                .WithConvertor(new OrderSettingsToValueConverter<double>("TriggerPrice"));
        }

        private protected override void BindTakeProfit(IBracketViewController controller)
        {
            base.BindTakeProfit(controller);

            Bind(controller, "orderType");
            Bind(controller, "side", "additionalParameters")
                .WithConvertor(new OrderSettingsToValueConverter<Side>("Side"));

            Bind(controller, "quantity", "additionalParameters")
                .WithConvertor(new OrderSettingsToValueConverter<double>("Quantity"));

            Bind(controller, "price", "additionalParameters")
                .WithConvertor(new OrderSettingsToValueConverter<double>("Price"));

            Bind(controller, "triggerPrice", "additionalParameters")
                .WithConvertor(new OrderSettingsToValueConverter<double>("TriggerPrice"));
        }

        public override void OnTimerTick()
        {
            base.OnTimerTick();
            // A missing container yields null, so a stale message from an earlier tick is replaced
            // rather than kept.
            Error = OrderTypeSettingsContainer?.Error;
        }

        public override void Localize()
        {
            base.Localize();
            symbolLookup.Label = "Symbol".loc();
            symbolLookup.Localize();

            orderTypeDropDown.Label = "Order type".loc();
            // PluginFolder is passed through as is and stays null unless it was set before
            // Localize runs.
            orderTypeDropDown.Localize(PluginFolder);

            PlaceOrderButton.Text = "Place order".loc();
            SaveButton.Text = "Save".loc();
            CancelButton.Text = "Cancel".loc();
        }

        public override void Dispose()
        {
            // The handler is detached before the lookup is disposed, and base.Dispose runs last,
            // after all of this view's controllers.
            symbolLookup.PropertyChanged -= LookupOnPropertyChanged;
            symbolLookup.Dispose();
            orderTypeDropDown.Dispose();
            PlaceOrderButton.Dispose();
            SaveButton.Dispose();
            CancelButton.Dispose();
            base.Dispose();
        }
    }
}

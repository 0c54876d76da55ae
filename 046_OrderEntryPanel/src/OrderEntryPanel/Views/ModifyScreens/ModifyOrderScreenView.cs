/*
 * Builds the order-modify screen on top of the base modify screen. It adds read-only info rows, an
 * order-type drop-down with its parameter settings, a single/multi brackets switcher, a
 * multi-bracket button, single stop-loss and take-profit controllers, and a separator. Initialize
 * creates and populates every controller on the window's browser. BindContext then links each one
 * to context properties through converters. One shared handler keeps the separator visible while
 * any bracket widget is visible. Initialize must run before BindContext, OnTimerTick, Localize or
 * Dispose, because those dereference the fields it sets.
 */
using System.Collections.Generic;
using System.ComponentModel;
using OrderEntryPanel.Converters;
using OrderEntryPanel.ViewControllers.Brackets.Multiple;
using OrderEntryPanel.ViewControllers.Brackets.Single;
using OrderEntryPanel.ViewControllers.Brackets.Single.BracketViewController;
using OrderEntryPanel.ViewControllers.Brackets.Single.Behaviors;
using OrderEntryPanel.ViewControllers.ModifyScreens;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace OrderEntryPanel.Views.ModifyScreens;

public class ModifyOrderScreenView : ModifyScreenView
{
    /// <summary>
    /// Info rows are created through AddInfoController, so the base class localizes and disposes
    /// them; these fields only hold references for binding.
    /// </summary>
    private InfoViewController accountInfoController;
    private InfoViewController orderIdInfoController;
    private InfoViewController connectionInfoController;
    private InfoViewController symbolInfoController;
    private InfoViewController orderTypeInfoController;
    private InfoViewController sideInfoController;
    private DropDownViewController orderTypeDropDown;
    private SettingItemContainerViewController orderTypeSettingsContainer;
    private RadioButtonSwitcherViewController bracketsModeSwitcher;
    private MultipleBracketsViewController multipleSlTpButton;
    private BracketViewController stopLossController;
    private BracketViewController takeProfitController;
    private SeparatorViewController bracketsSeparator;

    /// <summary>
    /// Passed to the drop-down's Localize, so it must be set before Localize is called.
    /// </summary>
    public string PluginFolder { get; set; }

    public override void Initialize(INativeWindow window)
    {
        base.Initialize(window);

        this.accountInfoController = AddInfoController(window.Browser, "Account");
        this.orderIdInfoController = AddInfoController(window.Browser, "Order ID");
        this.connectionInfoController = AddInfoController(window.Browser, "Connection");
        this.symbolInfoController = AddInfoController(window.Browser, "Symbol");
        this.orderTypeInfoController = AddInfoController(window.Browser, "Order type");
        this.sideInfoController = AddInfoController(window.Browser, "Side");
        
        this.orderTypeDropDown = new DropDownViewController(window.Browser, "order_type");
        this.orderTypeDropDown.Initialize();
        this.orderTypeDropDown.Populate();

        this.orderTypeSettingsContainer = new SettingItemContainerViewController(window.Browser, "order_type_parameters");
        this.orderTypeSettingsContainer.Initialize();

        this.bracketsModeSwitcher = new RadioButtonSwitcherViewController(window.Browser, "brackets_mode");
        this.bracketsModeSwitcher.Initialize();
        // Item values are BracketsMode cast to int, and SetLabel uses the same ints, so
        // BracketsMode.Single is shown as "Simple".
        this.bracketsModeSwitcher.Items = new List<SelectItem>
        {
            new SelectItem("Single", (int)BracketsMode.Single),
            new SelectItem("Multi", (int)BracketsMode.Multi),
        };
        this.bracketsModeSwitcher.SetLabel((int)BracketsMode.Single, "Simple");
        this.bracketsModeSwitcher.SetLabel((int)BracketsMode.Multi, "Multi");
        this.bracketsModeSwitcher.Populate();
        // The switcher, the multi button and both single controllers share one handler; the
        // separator itself is never subscribed.
        this.bracketsModeSwitcher.PropertyChanged += this.BracketsOnPropertyChanged;

        this.multipleSlTpButton = new MultipleBracketsViewController(window.Browser);
        this.multipleSlTpButton.Initialize();
        this.multipleSlTpButton.Populate();
        this.multipleSlTpButton.PropertyChanged += this.BracketsOnPropertyChanged;

        this.stopLossController = new BracketViewController(window.Browser, "stop_loss", new StopLossBehavior());
        this.stopLossController.Initialize();
        this.stopLossController.Populate();
        this.stopLossController.PropertyChanged += this.BracketsOnPropertyChanged;

        this.takeProfitController = new BracketViewController(window.Browser, "take_profit", new TakeProfitBehavior());
        this.takeProfitController.Initialize();
        this.takeProfitController.Populate();
        this.takeProfitController.PropertyChanged += this.BracketsOnPropertyChanged;

        this.bracketsSeparator = new SeparatorViewController(window.Browser, "brackets_separator");
        this.bracketsSeparator.Initialize();
        this.bracketsSeparator.Populate();
    }

    protected override void BindContext()
    {
        base.BindContext();

        // Each converter uses null-conditional access, so a missing account, order or symbol shows
        // null rather than throwing.
        this.Bind(this.accountInfoController, "value", "account")
            .WithConvertor(new ValueConverter<Account>(a => a?.GetCurrentName()))
            .ApplyValue();

        this.Bind(this.orderIdInfoController, "value", "order")
            .WithConvertor(new ValueConverter<IOrder>(o => o?.Id))
            .ApplyValue();

        this.Bind(this.connectionInfoController, "value", "symbol")
            .WithConvertor(new ValueConverter<Symbol>(s => s?.Connection?.Name))
            .ApplyValue();

        this.Bind(this.symbolInfoController, "value", "symbol")
            .WithConvertor(new ValueConverter<Symbol>(s => s?.Name))
            .ApplyValue();

        // A null order gives an empty string; otherwise OrderType.Format renders the order's type.
        this.Bind(this.orderTypeInfoController, "value", "order")
            .WithConvertor(new ValueConverter<IOrder>(o => o != null ? OrderType.Format(o) : string.Empty))
            .ApplyValue();

        // Side is not null-checked, unlike the other rows.
        this.Bind(this.sideInfoController, "value", "side")
            .WithConvertor(new ValueConverter<Side>(s => s.ToString()))
            .ApplyValue();

        // Only Side.Buy maps to "greenColor"; every other side value maps to "redColor".
        this.Bind(this.sideInfoController, "color", "side")
            .WithConvertor(new ValueConverter<Side>(s => s == Side.Buy ? "greenColor" : "redColor"))
            .ApplyValue();

        this.Bind(this.orderTypeDropDown, "visible", "allowModifyOrderType")
            .ApplyValue();
        // Items are bound before selectedItem so the selection can match an existing item.
        this.Bind(this.orderTypeDropDown, "items", "orderTypes")
            .WithConvertor(new OrderTypesToComboItemsConverter())
            .ApplyValue();
        this.Bind(this.orderTypeDropDown, "selectedItem", "orderType")
            .WithConvertor(new OrderTypeToComboItemConverter())
            .ApplyValue();

        // The container receives both the settings and the command it invokes when they change.
        this.Bind(this.orderTypeSettingsContainer, "settings", "additionalParameters").ApplyValue();
        this.Bind(this.orderTypeSettingsContainer, "command", "orderSettingsChangedCommand").ApplyValue();

        this.Bind(this.bracketsModeSwitcher, "visible", "isMultiBracketAllowed").ApplyValue();
        this.Bind(this.bracketsModeSwitcher, "selectedItem", "bracketMode")
            .WithConvertor(new BracketsModeToSelectItemConverter())
            .ApplyValue();

        // The multi button is visible only when bracketMode equals Multi, the opposite of the
        // single controllers' show binding.
        this.Bind(this.multipleSlTpButton, "visible", "bracketMode")
            .WithConvertor(new BracketsModeToBooleanConverter(BracketsMode.Multi))
            .ApplyValue();
        this.Bind(this.multipleSlTpButton, "symbol").ApplyValue();
        // Quantity is read out of additionalParameters by the "Quantity" name.
        this.Bind(this.multipleSlTpButton, "quantity", "additionalParameters")
            .WithConvertor(new OrderSettingsToValueConverter<double>("Quantity"))
            .ApplyValue();
        // The bracket lists reach the multi button only while it is visible; the single
        // controllers filter the same lists by their own visibility.
        this.Bind(this.multipleSlTpButton, "stopLossItems")
            .WithPredicate(_ => this.multipleSlTpButton.Visible)
            .ApplyValue();
        this.Bind(this.multipleSlTpButton, "takeProfitItems")
            .WithPredicate(_ => this.multipleSlTpButton.Visible)
            .ApplyValue();

        // Both stop-loss consumers read stopLossItems, and take-profit works the same way; the
        // visibility predicates decide which consumer receives the update.
        this.BindBracketController(this.stopLossController, "stopLossItems");
        this.BindBracketController(this.takeProfitController, "takeProfitItems");
    }

    /// <summary>
    /// Show follows Single mode, and the bracket list goes through SlTpHolderCollectionConverter
    /// only while the controller is visible. Side, quantity, price and trigger price are taken by
    /// name from additionalParameters, so edits to the order parameters reach the bracket
    /// controller.
    /// </summary>
    private void BindBracketController(IBracketViewController controller, string bracketBindingName)
    {
        // Show is true only for BracketsMode.Single.
        this.Bind(controller, "show", "bracketMode")
            .WithConvertor(new BracketsModeToBooleanConverter(BracketsMode.Single))
            .ApplyValue();
        // Every binding applies its current value at once and then follows context changes.
        this.Bind(controller, "symbol").ApplyValue();
        this.Bind(controller, "account").ApplyValue();
        // The predicate checks controller.Visible, not the show value bound above.
        this.Bind(controller, "bracket", bracketBindingName)
            .WithConvertor(new SlTpHolderCollectionConverter())
            .WithPredicate(_ => controller.Visible)
            .ApplyValue();
        this.Bind(controller, "orderType").ApplyValue();
        this.Bind(controller, "side", "additionalParameters")
            .WithConvertor(new OrderSettingsToValueConverter<Side>("Side"))
            .ApplyValue();
        this.Bind(controller, "quantity", "additionalParameters")
            .WithConvertor(new OrderSettingsToValueConverter<double>("Quantity"))
            .ApplyValue();
        this.Bind(controller, "price", "additionalParameters")
            .WithConvertor(new OrderSettingsToValueConverter<double>("Price"))
            .ApplyValue();
        this.Bind(controller, "triggerPrice", "additionalParameters")
            .WithConvertor(new OrderSettingsToValueConverter<double>("TriggerPrice"))
            .ApplyValue();
    }

    /// <summary>
    /// Only the two single bracket controllers are ticked here, after the base tick.
    /// </summary>
    public override void OnTimerTick()
    {
        base.OnTimerTick();

        this.stopLossController.OnTimerTick();
        this.takeProfitController.OnTimerTick();
    }

    public override void Localize()
    {
        base.Localize();

        // The label is assigned before Localize(PluginFolder) runs.
        this.orderTypeDropDown.Label = loc._("Order type");
        this.orderTypeDropDown.Localize(this.PluginFolder);
        this.stopLossController.Localize();
        this.takeProfitController.Localize();
    }

    public override void Dispose()
    {
        // Each subscribed controller has the handler removed before it is disposed; base.Dispose
        // runs last and disposes the buttons and info rows.
        this.orderTypeDropDown.Dispose();
        this.orderTypeSettingsContainer.Dispose();
        this.bracketsModeSwitcher.PropertyChanged -= this.BracketsOnPropertyChanged;
        this.bracketsModeSwitcher.Dispose();
        this.multipleSlTpButton.PropertyChanged -= this.BracketsOnPropertyChanged;
        this.multipleSlTpButton.Dispose();
        this.stopLossController.PropertyChanged -= this.BracketsOnPropertyChanged;
        this.stopLossController.Dispose();
        this.takeProfitController.PropertyChanged -= this.BracketsOnPropertyChanged;
        this.takeProfitController.Dispose();

        base.Dispose();
    }

    private void BracketsOnPropertyChanged(object sender, PropertyChangedEventArgs e)
    {
        // Only changes to "Visible" affect the separator; all other property names are ignored.
        if (e.PropertyName != "Visible") return;

        // For example, with the switcher hidden, the multi button hidden and both single
        // controllers visible, the separator is shown; only when all four are hidden does it hide.
        this.bracketsSeparator.Visible = this.bracketsModeSwitcher.Visible ||
            this.multipleSlTpButton.Visible ||
            this.stopLossController.Visible || this.takeProfitController.Visible;
    }
}

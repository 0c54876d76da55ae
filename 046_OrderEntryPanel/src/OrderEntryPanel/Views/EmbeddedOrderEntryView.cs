/*
 * Builds a compact order-entry panel on top of OrderEntryView: it adds labels, separators, a
 * positions-and-orders info block and a large set of trading, position and order-cancel buttons,
 * each attached to an element id in the window's browser. Initialize creates every controller, so
 * it must run before BindContext, which reads those fields without null checks. BindContext
 * attaches each button to one action object of an EmbeddedOrderEntryViewModel and subscribes to
 * those actions so a group's separator tracks whether any of its buttons is still shown. Dispose
 * releases the controllers and removes the same subscriptions. A bindable "index" property lets a
 * bound value run a quick-button command.
 */
#nullable enable
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using OrderEntryPanel.ViewControllers;
using OrderEntryPanel.ViewModels;
using OrderEntryPanel.ViewControllers.Brackets.Single;
using OrderEntryPanel.ViewControllers.Brackets.Single.Behaviors;
using OrderEntryPanel.ViewControllers.MultipleSlTp;
using OrderEntryPanel.ViewControllers.Brackets.Multiple;
using TradingPlatform.BusinessLayer;
using OrderEntryPanel.ViewControllers.QuickButtons;
using TradingPlatform.BusinessLayer.DataBinding.Converters;
using OrderEntryPanel.Converters;
using TradingPlatform.BusinessLayer.Utils;

namespace OrderEntryPanel.Views;

/// <summary>
/// Button fields fall into three groups (trading, position and order actions), and each group has
/// one separator whose visibility follows the group; adding a button means touching Initialize,
/// BindContext, Dispose and the matching Is…Visible method.
/// </summary>
public class EmbeddedOrderEntryView : OrderEntryView
{
    /// <summary>
    /// Backing field for the bindable "index" property below; starts at 0.
    /// </summary>
    private int buttonIndexToExecute = 0;
    private LabelViewController buyLabel;
    private LabelViewController sellLabel;
    private ButtonViewController buyAskButton;
    private ButtonViewController sellAskButton;
    private ButtonViewController buyBidButton;
    private ButtonViewController sellBidButton;
    private ButtonViewController buyMarketButton;
    private ButtonViewController sellMarketButton;

    private ButtonViewController flattenButton;
    private ButtonViewController accountFlattenButton;
    private ButtonViewController flattenAllButton;
    private ButtonViewController closePositionsButton;
    private ButtonViewController reverseButton;
    private ButtonViewController breakEvenButton;
    private ButtonViewController adjustSlTpButton;
    private ButtonViewController reverseAndCancelButton;

    private ButtonViewController cancelAllOrdersButton;
    private ButtonViewController cancelBuyButton;
    private ButtonViewController cancelSellButton;
    private ButtonViewController cancelLimitsButton;
    private ButtonViewController cancelStopsButton;
    private ButtonViewController cancelNearBuyButton;
    private ButtonViewController cancelFurthesBuyButton;
    private ButtonViewController cancelNearBuyLimitButton;
    private ButtonViewController cancelFarBuyLimitButton;
    private ButtonViewController cancelNearBuyStopButton;
    private ButtonViewController cancelFarBuyStopButton;
    private ButtonViewController cancelNearSellButton;
    private ButtonViewController cancelFurthesSellButton;
    private ButtonViewController cancelNearSellLimitButton;
    private ButtonViewController cancelFarSellLimitButton;
    private ButtonViewController cancelNearSellStopButton;
    private ButtonViewController cancelFarSellStopButton;

    private SeparatorViewController tradingActionsSeparator;
    private SeparatorViewController positionActionsSeparator;
    private SeparatorViewController orderActionsSeparator;

    /// <summary>
    /// Set only when the binding context really is an EmbeddedOrderEntryViewModel; Dispose uses it
    /// to know which action subscriptions to remove.
    /// </summary>
    private EmbeddedOrderEntryViewModel viewModel;

    /// <summary>
    /// Filled by the CustomFactory in Initialize when a SettingItemQuickButtons item is built;
    /// stays null until then.
    /// </summary>
    private SettingItemQuickButtonsViewController quickButtonsViewController;

    private PositionsAndOrdersInfoViewController positionsAndOrdersInfoViewController;
    private SeparatorViewController positionsAndOrdersInfoSeparator;

    /// <summary>
    /// A new value runs the quick-button command at that index. SetValue's result decides whether
    /// anything runs: if it returns false, nothing is executed, so writing 2 and then 2 again
    /// executes once, not twice. If the quick-buttons controller has not been created yet, the
    /// null-conditional call does nothing and the index is only stored.
    /// </summary>
    [Bindable("index")]
    private int ButtonIndexToExecute
    {
        get => buttonIndexToExecute;
        set
        {
            if (!this.SetValue(ref this.buttonIndexToExecute, value))
            {
                return;
            }
            this.quickButtonsViewController?.ExecuteCommand(this.ButtonIndexToExecute);
        }
    }

    public override void Initialize(INativeWindow window)
    {
        // Base initialization runs first so that OrderTypeSettingsContainer and the other
        // inherited controls exist before CustomFactory is assigned further down.
        base.Initialize(window);

        // The info block subscribes to its own PropertyChanged so its separator can follow its
        // "Visible" changes. Dispose removes this handler.
        positionsAndOrdersInfoViewController = new PositionsAndOrdersInfoViewController(window.Browser, "position_info");
        positionsAndOrdersInfoViewController.Initialize();
        positionsAndOrdersInfoViewController.Populate();
        positionsAndOrdersInfoViewController.PropertyChanged += PositionInfoOnPropertyChanged;

        positionsAndOrdersInfoSeparator = new SeparatorViewController(window.Browser, "position_info_separator");
        positionsAndOrdersInfoSeparator.Initialize();
        positionsAndOrdersInfoSeparator.Populate();

        buyLabel = new(window.Browser, "buy_label");
        buyLabel.Initialize();
        buyLabel.Populate();
        sellLabel = new(window.Browser, "sell_label");
        sellLabel.Initialize();
        sellLabel.Populate();

        // InitializeButton creates, initializes and populates each button in one call; the string
        // is the element id the button attaches to.
        this.InitializeButton(out this.buyAskButton, window.Browser, "buy_ask");
        this.InitializeButton(out this.sellAskButton, window.Browser, "sell_ask");
        this.InitializeButton(out this.buyBidButton, window.Browser, "buy_bid");
        this.InitializeButton(out this.sellBidButton, window.Browser, "sell_bid");
        this.InitializeButton(out this.buyMarketButton, window.Browser, "buy_mkt");
        this.InitializeButton(out this.sellMarketButton, window.Browser, "sell_mkt");

        this.InitializeButton(out this.flattenButton, window.Browser, "flatten");
        this.InitializeButton(out this.accountFlattenButton, window.Browser, "account_flatten");
        this.InitializeButton(out this.flattenAllButton, window.Browser, "flatten_all");
        this.InitializeButton(out this.closePositionsButton, window.Browser, "closepositions");
        this.InitializeButton(out this.reverseButton, window.Browser, "reverse");
        this.InitializeButton(out this.reverseAndCancelButton, window.Browser, "reverseandcancel");
        this.InitializeButton(out this.breakEvenButton, window.Browser, "break_even");
        this.InitializeButton(out this.adjustSlTpButton, window.Browser, "adjust_sl_tp");

        this.InitializeButton(out this.cancelAllOrdersButton, window.Browser, "cancelorders");
        this.InitializeButton(out this.cancelBuyButton, window.Browser, "cancelbuy");
        this.InitializeButton(out this.cancelSellButton, window.Browser, "cancelsell");
        this.InitializeButton(out this.cancelLimitsButton, window.Browser, "cancellimit");
        this.InitializeButton(out this.cancelStopsButton, window.Browser, "cancelstop");

        this.InitializeButton(out this.cancelNearBuyButton, window.Browser, "cancel_near_buy");
        this.InitializeButton(out this.cancelFurthesBuyButton, window.Browser, "cancel_far_buy");

        this.InitializeButton(out this.cancelNearBuyLimitButton, window.Browser, "cancel_near_buy_limit");
        this.InitializeButton(out this.cancelFarBuyLimitButton, window.Browser, "cancel_far_buy_limit");
        this.InitializeButton(out this.cancelNearBuyStopButton, window.Browser, "cancel_near_buy_stop");
        this.InitializeButton(out this.cancelFarBuyStopButton, window.Browser, "cancel_far_buy_stop");

        this.InitializeButton(out this.cancelNearSellButton, window.Browser, "cancel_near_sell");
        this.InitializeButton(out this.cancelFurthesSellButton, window.Browser, "cancel_far_sell");

        this.InitializeButton(out this.cancelNearSellLimitButton, window.Browser, "cancel_near_sell_limit");
        this.InitializeButton(out this.cancelFarSellLimitButton, window.Browser, "cancel_far_sell_limit");
        this.InitializeButton(out this.cancelNearSellStopButton, window.Browser, "cancel_near_sell_stop");
        this.InitializeButton(out this.cancelFarSellStopButton, window.Browser, "cancel_far_sell_stop");

        // Double-click skipping is switched on for the position and order-cancel buttons only. The
        // six buy/sell buttons above keep the default.
        this.flattenButton.SkipMouseDoubleClick = true;
        this.accountFlattenButton.SkipMouseDoubleClick = true;
        this.flattenAllButton.SkipMouseDoubleClick = true;
        this.closePositionsButton.SkipMouseDoubleClick = true;
        this.breakEvenButton.SkipMouseDoubleClick = true;
        this.adjustSlTpButton.SkipMouseDoubleClick = true;
        this.reverseButton.SkipMouseDoubleClick = true;
        this.reverseAndCancelButton.SkipMouseDoubleClick = true;
        this.cancelAllOrdersButton.SkipMouseDoubleClick = true;
        this.cancelBuyButton.SkipMouseDoubleClick = true;
        this.cancelSellButton.SkipMouseDoubleClick = true;
        this.cancelLimitsButton.SkipMouseDoubleClick = true;
        this.cancelStopsButton.SkipMouseDoubleClick = true;
        this.cancelNearBuyButton.SkipMouseDoubleClick = true;
        this.cancelFurthesBuyButton.SkipMouseDoubleClick = true;
        this.cancelNearBuyLimitButton.SkipMouseDoubleClick = true;
        this.cancelFarBuyLimitButton.SkipMouseDoubleClick = true;
        this.cancelNearBuyStopButton.SkipMouseDoubleClick = true;
        this.cancelFarBuyStopButton.SkipMouseDoubleClick = true;
        this.cancelNearSellButton.SkipMouseDoubleClick = true;
        this.cancelFurthesSellButton.SkipMouseDoubleClick = true;
        this.cancelNearSellLimitButton.SkipMouseDoubleClick = true;
        this.cancelFarSellLimitButton.SkipMouseDoubleClick = true;
        this.cancelNearSellStopButton.SkipMouseDoubleClick = true;
        this.cancelFarSellStopButton.SkipMouseDoubleClick = true;

        // The three separators divide the trading, position and order button groups. Their Visible
        // flags are later driven by the OnTradingActionPropertyChanged,
        // OnPositionActionPropertyChanged and OnOrderActionPropertyChanged handlers.
        this.tradingActionsSeparator = new SeparatorViewController(window.Browser, "trading_separator");
        this.tradingActionsSeparator.Initialize();
        this.tradingActionsSeparator.Populate();

        this.positionActionsSeparator = new SeparatorViewController(window.Browser, "positions_separator");
        this.positionActionsSeparator.Initialize();
        this.positionActionsSeparator.Populate();

        this.orderActionsSeparator = new SeparatorViewController(window.Browser, "orders_separator");
        this.orderActionsSeparator.Initialize();
        this.orderActionsSeparator.Populate();

        // Custom factory for setting items. A SettingItemQuickButtons item gets a
        // SettingItemQuickButtonsViewController, which is stored in a field so
        // ButtonIndexToExecute can reach it. Any other item returns null, leaving it to whatever
        // the container does without a custom result. If several quick-button items are built, the
        // field keeps only the last one.
        this.OrderTypeSettingsContainer.CustomFactory = ((bindedObject, item, viewModelKey) =>
        {
            switch (item)
            {
                case SettingItemQuickButtons _:
                    return this.quickButtonsViewController = new SettingItemQuickButtonsViewController(bindedObject, item);
                default:
                    return null;
            }
        });
    }

    /// <summary>
    /// Replaces the base stop-loss controller with a button-style bracket controller attached to
    /// element "sl", with StopLossBehavior; BindContext later gives it this view's whole binding
    /// context.
    /// </summary>
    private protected override IBracketViewController CreateStopLossViewController(IHtmlBindable browser)
    {
        return new BracketButtonViewController(new StopLossBehavior(), browser, "sl");
    }

    /// <summary>
    /// Take-profit counterpart of CreateStopLossViewController, attached to element "tp" with
    /// TakeProfitBehavior.
    /// </summary>
    private protected override IBracketViewController CreateTakeProfitViewController(IHtmlBindable browser)
    {
        return new BracketButtonViewController(new TakeProfitBehavior(), browser, "tp");
    }

    /// <summary>
    /// Uses an out parameter so each call in Initialize can assign a field directly; the order
    /// create, Initialize, Populate is kept the same as for the labels and separators.
    /// </summary>
    private void InitializeButton(out ButtonViewController button, IHtmlBindable browser, string elementId)
    {
        button = new(browser, elementId);
        button.Initialize();
        button.Populate();
    }

    protected override void BindContext()
    {
        // The base bindings are set first. The inherited controls bound below, such as
        // AccountLookup and the stop-loss and take-profit controllers, are then given the same
        // "isSlimModeEnabled" binding as each button gets in BindButton.
        base.BindContext();

        this.Bind(this.AccountLookup, "isSlimModeEnabled").ApplyValue();
        this.Bind(this.OrderTypeSettingsContainer, "isSlimModeEnabled").ApplyValue();
        this.Bind(this.BracketsModeSwitcher, "isSlimModeEnabled").ApplyValue();
        this.Bind(this.MultipleSlTpButton, "isSlimModeEnabled").ApplyValue();
        this.Bind(this.StopLossController, "isSlimModeEnabled").ApplyValue();
        this.Bind(this.TakeProfitController, "isSlimModeEnabled").ApplyValue();

        // Binds the "index" property declared on this class. Applying the value can reach the
        // ButtonIndexToExecute setter and so run a quick-button command during binding if the
        // value differs from the stored one.
        this.Bind("index").ApplyValue();

        // With a binding context of any other type, the cast yields null. No button is bound, no
        // action is subscribed, and the info block keeps its previous binding context.
        this.viewModel = this.BindingContext as EmbeddedOrderEntryViewModel;
        if (this.viewModel != null)
        {
            // Each button takes one action object as its own binding context. In BindButton its
            // visibility, enabled state, text, tooltip and command all come from that action.
            this.BindButton(this.buyAskButton, this.viewModel.BuyAskAction);
            this.BindButton(this.sellAskButton, this.viewModel.SellAskAction);
            this.BindButton(this.buyBidButton, this.viewModel.BuyBidAction);
            this.BindButton(this.sellBidButton, this.viewModel.SellBidAction);
            this.BindButton(this.buyMarketButton, this.viewModel.BuyMarketAction);
            this.BindButton(this.sellMarketButton, this.viewModel.SellMarketAction);

            this.BindButton(this.flattenButton, this.viewModel.FlattenAction);
            this.BindButton(this.accountFlattenButton, this.viewModel.AccountFlattenAction);
            this.BindButton(this.flattenAllButton, this.viewModel.FlattenAllAction);
            this.BindButton(this.closePositionsButton, this.viewModel.ClosePositionsAction);
            this.BindButton(this.reverseButton, this.viewModel.ReverseAction);
            this.BindButton(this.breakEvenButton, this.viewModel.BreakEventAction);
            this.BindButton(this.adjustSlTpButton, this.viewModel.AdjustSlTpAction);
            this.BindButton(this.reverseAndCancelButton, this.viewModel.ReverseAndCancelAction);

            this.BindButton(this.cancelAllOrdersButton, this.viewModel.CancelAllOrdersAction);
            this.BindButton(this.cancelLimitsButton, this.viewModel.CancelLimitsAction);
            this.BindButton(this.cancelStopsButton, this.viewModel.CancelStopsAction);

            this.BindButton(this.cancelBuyButton, this.viewModel.CancelBuyAction);
            this.BindButton(this.cancelSellButton, this.viewModel.CancelSellAction);

            this.BindButton(this.cancelNearBuyButton, this.viewModel.CancelNearBuyAction);
            this.BindButton(this.cancelFurthesBuyButton, this.viewModel.CancelFarBuyAction);

            this.BindButton(this.cancelNearBuyLimitButton, this.viewModel.CancelNearBuyLimitAction);
            this.BindButton(this.cancelFarBuyLimitButton, this.viewModel.CancelFarBuyLimitAction);
            this.BindButton(this.cancelNearBuyStopButton, this.viewModel.CancelNearBuyStopAction);
            this.BindButton(this.cancelFarBuyStopButton, this.viewModel.CancelFarBuyStopAction);

            this.BindButton(this.cancelNearSellButton, this.viewModel.CancelNearSellAction);
            this.BindButton(this.cancelFurthesSellButton, this.viewModel.CancelFarSellAction);

            this.BindButton(this.cancelNearSellLimitButton, this.viewModel.CancelNearSellLimitAction);
            this.BindButton(this.cancelFarSellLimitButton, this.viewModel.CancelFarSellLimitAction);
            this.BindButton(this.cancelNearSellStopButton, this.viewModel.CancelNearSellStopAction);
            this.BindButton(this.cancelFarSellStopButton, this.viewModel.CancelFarSellStopAction);

            // Every action in a group shares one handler. A change in any member's "Hidden"
            // property recomputes the whole group's visibility. Dispose removes each of these
            // subscriptions in the same grouping.
            this.viewModel.BuyAskAction.PropertyChanged += OnTradingActionPropertyChanged;
            this.viewModel.SellAskAction.PropertyChanged += OnTradingActionPropertyChanged;
            this.viewModel.BuyBidAction.PropertyChanged += OnTradingActionPropertyChanged;
            this.viewModel.SellBidAction.PropertyChanged += OnTradingActionPropertyChanged;
            this.viewModel.BuyMarketAction.PropertyChanged += OnTradingActionPropertyChanged;
            this.viewModel.SellMarketAction.PropertyChanged += OnTradingActionPropertyChanged;

            this.viewModel.FlattenAction.PropertyChanged += OnPositionActionPropertyChanged;
            this.viewModel.AccountFlattenAction.PropertyChanged += OnPositionActionPropertyChanged;
            this.viewModel.FlattenAllAction.PropertyChanged += OnPositionActionPropertyChanged;
            this.viewModel.ClosePositionsAction.PropertyChanged += OnPositionActionPropertyChanged;
            this.viewModel.ReverseAction.PropertyChanged += OnPositionActionPropertyChanged;
            this.viewModel.ReverseAndCancelAction.PropertyChanged += OnPositionActionPropertyChanged;
            this.viewModel.BreakEventAction.PropertyChanged += OnPositionActionPropertyChanged;
            this.viewModel.AdjustSlTpAction.PropertyChanged += OnPositionActionPropertyChanged;

            this.viewModel.CancelAllOrdersAction.PropertyChanged += OnOrderActionPropertyChanged;
            this.viewModel.CancelBuyAction.PropertyChanged += OnOrderActionPropertyChanged;
            this.viewModel.CancelSellAction.PropertyChanged += OnOrderActionPropertyChanged;
            this.viewModel.CancelLimitsAction.PropertyChanged += OnOrderActionPropertyChanged;
            this.viewModel.CancelStopsAction.PropertyChanged += OnOrderActionPropertyChanged;

            this.viewModel.CancelNearBuyAction.PropertyChanged += OnOrderActionPropertyChanged;
            this.viewModel.CancelNearBuyLimitAction.PropertyChanged += OnOrderActionPropertyChanged;
            this.viewModel.CancelNearBuyStopAction.PropertyChanged += OnOrderActionPropertyChanged;
            this.viewModel.CancelFarBuyAction.PropertyChanged += OnOrderActionPropertyChanged;
            this.viewModel.CancelFarBuyLimitAction.PropertyChanged += OnOrderActionPropertyChanged;
            this.viewModel.CancelFarBuyStopAction.PropertyChanged += OnOrderActionPropertyChanged;

            this.viewModel.CancelNearSellAction.PropertyChanged += OnOrderActionPropertyChanged;
            this.viewModel.CancelNearSellLimitAction.PropertyChanged += OnOrderActionPropertyChanged;
            this.viewModel.CancelNearSellStopAction.PropertyChanged += OnOrderActionPropertyChanged;
            this.viewModel.CancelFarSellAction.PropertyChanged += OnOrderActionPropertyChanged;
            this.viewModel.CancelFarSellLimitAction.PropertyChanged += OnOrderActionPropertyChanged;
            this.viewModel.CancelFarSellStopAction.PropertyChanged += OnOrderActionPropertyChanged;

            this.positionsAndOrdersInfoViewController.BindingContext = this.viewModel.PositionsAndOrdersInfoViewModel;
        }

        // The stop-loss and take-profit controllers receive the view's full binding context, not a
        // single action. This only happens when they are ViewController instances, as the
        // BracketButtonViewController created above is expected to be.
        if (this.StopLossController is ViewController slViewController)
        {
            slViewController.BindingContext = this.BindingContext;
        }

        if (this.TakeProfitController is ViewController tpViewController)
        {
            tpViewController.BindingContext = this.BindingContext;
        }
    }

    /// <summary>
    /// Makes the action the button's binding context and binds its display properties. "visible" is
    /// bound twice, once by itself and once paired with "hidden", both through
    /// ButtonActionVisibilityConverter. "text" passes through StringToLocalizedStringConverter, so
    /// the action supplies a string that is localized for display. The last line binds the
    /// slim-mode flag on this view, not on the button's own context.
    /// </summary>
    private void BindButton(BindableView button, IBindableEntity buttonAction)
    {
        button.BindingContext = buttonAction;

        button.Bind("visible")
            .WithConvertor(new ButtonActionVisibilityConverter())
            .ApplyValue();

        button.Bind("visible", "hidden")
            .WithConvertor(new ButtonActionVisibilityConverter())
            .ApplyValue();

        button.Bind("enabled").ApplyValue();

        button.Bind("text")
            .WithConvertor(new StringToLocalizedStringConverter())
            .ApplyValue();

        button.Bind("tooltip").ApplyValue();
        button.Bind("command").ApplyValue();

        this.Bind(button, "isSlimModeEnabled").ApplyValue();
    }

    /// <summary>
    /// Starts editing the quantity field with a given value. When the container has no controller
    /// named "Quantity" of type SettingItemNumberViewController&lt;double&gt;, the call silently
    /// does nothing. The decimal argument goes to that double-typed controller's
    /// FocusAndContinueEditing unchanged.
    /// </summary>
    public void ActivateQuantity(decimal initialValue)
    {
        if (!this.OrderTypeSettingsContainer.TryGetViewController("Quantity", out SettingItemNumberViewController<double> quantityViewController))
        {
            return;
        }

        quantityViewController.FocusAndContinueEditing(initialValue);
    }

    public override void Localize()
    {
        // The base class localizes its own controls first. Here only the texts this class owns are
        // set: the two group labels and the info block's label.
        base.Localize();

        this.buyLabel.Text = loc._("Buy");
        this.sellLabel.Text = loc._("Sell");

        this.positionsAndOrdersInfoViewController.Label = loc._("Positions & Orders");
    }

    public override void Dispose()
    {
        // Base disposal runs first, and then every controller created in Initialize is disposed.
        // This assumes Initialize has run; any field still null would throw here.
        base.Dispose();

        this.positionsAndOrdersInfoViewController.PropertyChanged -= PositionInfoOnPropertyChanged;
        this.positionsAndOrdersInfoViewController.Dispose();
        this.positionsAndOrdersInfoSeparator.Dispose();

        this.buyLabel.Dispose();
        this.sellLabel.Dispose();

        this.buyAskButton.Dispose();
        this.sellAskButton.Dispose();
        this.buyBidButton.Dispose();
        this.sellBidButton.Dispose();
        this.buyMarketButton.Dispose();
        this.sellMarketButton.Dispose();

        this.flattenButton.Dispose();
        this.accountFlattenButton.Dispose();
        this.flattenAllButton.Dispose();
        this.closePositionsButton.Dispose();
        this.reverseButton.Dispose();
        this.reverseAndCancelButton.Dispose();
        this.breakEvenButton.Dispose();
        this.adjustSlTpButton.Dispose();

        this.cancelAllOrdersButton.Dispose();
        this.cancelBuyButton.Dispose();
        this.cancelSellButton.Dispose();
        this.cancelLimitsButton.Dispose();
        this.cancelStopsButton.Dispose();

        this.cancelNearBuyButton.Dispose();
        this.cancelFurthesBuyButton.Dispose();

        this.cancelNearBuyLimitButton.Dispose();
        this.cancelFarBuyLimitButton.Dispose();
        this.cancelNearBuyStopButton.Dispose();
        this.cancelFarBuyStopButton.Dispose();

        this.cancelNearSellButton.Dispose();
        this.cancelFurthesSellButton.Dispose();

        this.cancelNearSellLimitButton.Dispose();
        this.cancelFarSellLimitButton.Dispose();
        this.cancelNearSellStopButton.Dispose();
        this.cancelFarSellStopButton.Dispose();

        this.tradingActionsSeparator.Dispose();
        this.positionActionsSeparator.Dispose();
        this.orderActionsSeparator.Dispose();

        // The action objects belong to the view model, not to this view. Removing the handlers
        // stops those actions from calling back into a disposed view and from keeping it reachable
        // through their event lists. Clearing the field then makes a second Dispose skip this
        // block.
        if (this.viewModel != null)
        {
            this.viewModel.BuyAskAction.PropertyChanged -= OnTradingActionPropertyChanged;
            this.viewModel.SellAskAction.PropertyChanged -= OnTradingActionPropertyChanged;
            this.viewModel.BuyBidAction.PropertyChanged -= OnTradingActionPropertyChanged;
            this.viewModel.SellBidAction.PropertyChanged -= OnTradingActionPropertyChanged;
            this.viewModel.BuyMarketAction.PropertyChanged -= OnTradingActionPropertyChanged;
            this.viewModel.SellMarketAction.PropertyChanged -= OnTradingActionPropertyChanged;

            this.viewModel.FlattenAction.PropertyChanged -= OnPositionActionPropertyChanged;
            this.viewModel.AccountFlattenAction.PropertyChanged -= OnPositionActionPropertyChanged;
            this.viewModel.FlattenAllAction.PropertyChanged -= OnPositionActionPropertyChanged;
            this.viewModel.ClosePositionsAction.PropertyChanged -= OnPositionActionPropertyChanged;
            this.viewModel.ReverseAction.PropertyChanged -= OnPositionActionPropertyChanged;
            this.viewModel.ReverseAndCancelAction.PropertyChanged -= OnPositionActionPropertyChanged;
            this.viewModel.BreakEventAction.PropertyChanged -= OnPositionActionPropertyChanged;
            this.viewModel.AdjustSlTpAction.PropertyChanged -= OnPositionActionPropertyChanged;

            this.viewModel.CancelAllOrdersAction.PropertyChanged -= OnOrderActionPropertyChanged;
            this.viewModel.CancelBuyAction.PropertyChanged -= OnOrderActionPropertyChanged;
            this.viewModel.CancelSellAction.PropertyChanged -= OnOrderActionPropertyChanged;
            this.viewModel.CancelLimitsAction.PropertyChanged -= OnOrderActionPropertyChanged;
            this.viewModel.CancelStopsAction.PropertyChanged -= OnOrderActionPropertyChanged;

            this.viewModel.CancelNearBuyAction.PropertyChanged -= OnOrderActionPropertyChanged;
            this.viewModel.CancelNearBuyLimitAction.PropertyChanged -= OnOrderActionPropertyChanged;
            this.viewModel.CancelNearBuyStopAction.PropertyChanged -= OnOrderActionPropertyChanged;
            this.viewModel.CancelFarBuyAction.PropertyChanged -= OnOrderActionPropertyChanged;
            this.viewModel.CancelFarBuyLimitAction.PropertyChanged -= OnOrderActionPropertyChanged;
            this.viewModel.CancelFarBuyStopAction.PropertyChanged -= OnOrderActionPropertyChanged;

            this.viewModel.CancelNearSellAction.PropertyChanged -= OnOrderActionPropertyChanged;
            this.viewModel.CancelNearSellLimitAction.PropertyChanged -= OnOrderActionPropertyChanged;
            this.viewModel.CancelNearSellStopAction.PropertyChanged -= OnOrderActionPropertyChanged;
            this.viewModel.CancelFarSellAction.PropertyChanged -= OnOrderActionPropertyChanged;
            this.viewModel.CancelFarSellLimitAction.PropertyChanged -= OnOrderActionPropertyChanged;
            this.viewModel.CancelFarSellStopAction.PropertyChanged -= OnOrderActionPropertyChanged;

            this.viewModel = null;
        }
    }

    /// <summary>
    /// Only "Hidden" changes matter. The whole trading group is rechecked instead of trusting the
    /// sender alone, so hiding one button leaves the separator and labels in place while any other
    /// trading button is still visible. The Buy and Sell labels share the separator's visibility
    /// because they belong to the same group.
    /// </summary>
    private void OnTradingActionPropertyChanged(object? sender, System.ComponentModel.PropertyChangedEventArgs e)
    {
        if (e.PropertyName != "Hidden")
        {
            return;
        }

        var isVisible = IsTradingButtonsVisible();

        this.tradingActionsSeparator.Visible = isVisible;
        this.buyLabel.Visible = isVisible;
        this.sellLabel.Visible = isVisible;
    }

    /// <summary>
    /// Same pattern for the position group; only the separator depends on it.
    /// </summary>
    private void OnPositionActionPropertyChanged(object? sender, System.ComponentModel.PropertyChangedEventArgs e)
    {
        if (e.PropertyName != "Hidden")
        {
            return;
        }

        this.positionActionsSeparator.Visible = IsPositionButtonsVisible();
    }

    /// <summary>
    /// Same pattern for the order-cancel group, which is the largest, with seventeen buttons.
    /// </summary>
    private void OnOrderActionPropertyChanged(object? sender, System.ComponentModel.PropertyChangedEventArgs e)
    {
        if (e.PropertyName != "Hidden")
        {
            return;
        }

        this.orderActionsSeparator.Visible = IsOrderButtonsVisible();
    }

    /// <summary>
    /// Mirrors the info block's own visibility onto its separator, so hiding the block hides the
    /// line that sets it apart. Other property changes are ignored.
    /// </summary>
    private void PositionInfoOnPropertyChanged(object? sender, System.ComponentModel.PropertyChangedEventArgs e)
    {
        if (e.PropertyName != "Visible")
        {
            return;
        }

        positionsAndOrdersInfoSeparator.Visible = positionsAndOrdersInfoViewController.Visible;
    }

    /// <summary>
    /// True when at least one of the six buy/sell buttons is visible. For example, with buy-ask
    /// hidden and sell-market still visible, the OR yields true and the trading separator stays. It
    /// reads the buttons' Visible flags, which come from their bindings, not the actions' Hidden
    /// values directly.
    /// </summary>
    private bool IsTradingButtonsVisible()
    {
        return
            this.buyAskButton.Visible
            || this.sellAskButton.Visible
            || this.buyBidButton.Visible
            || this.sellBidButton.Visible
            || this.sellMarketButton.Visible
            || this.buyMarketButton.Visible;
    }

    /// <summary>
    /// True when at least one of the eight position-action buttons is visible; false only when
    /// every one of them is hidden.
    /// </summary>
    private bool IsPositionButtonsVisible()
    {
        return
            this.flattenButton.Visible
            || this.accountFlattenButton.Visible
            || this.flattenAllButton.Visible
            || this.closePositionsButton.Visible
            || this.reverseButton.Visible
            || this.reverseAndCancelButton.Visible
            || this.breakEvenButton.Visible
            || this.adjustSlTpButton.Visible;
    }

    /// <summary>
    /// True when at least one of the seventeen order-cancel buttons is visible; the list has to
    /// match the buttons subscribed to OnOrderActionPropertyChanged, or a group could lose its
    /// separator while a button still shows.
    /// </summary>
    private bool IsOrderButtonsVisible()
    {
        return
            this.cancelAllOrdersButton.Visible
            || this.cancelBuyButton.Visible
            || this.cancelSellButton.Visible
            || this.cancelLimitsButton.Visible
            || this.cancelStopsButton.Visible
            || this.cancelNearBuyButton.Visible
            || this.cancelFurthesBuyButton.Visible
            || this.cancelNearBuyLimitButton.Visible
            || this.cancelFarBuyLimitButton.Visible
            || this.cancelNearBuyStopButton.Visible
            || this.cancelFarBuyStopButton.Visible
            || this.cancelNearSellButton.Visible
            || this.cancelFurthesSellButton.Visible
            || this.cancelNearSellLimitButton.Visible
            || this.cancelFarSellLimitButton.Visible
            || this.cancelNearSellStopButton.Visible
            || this.cancelFarSellStopButton.Visible;
    }
}

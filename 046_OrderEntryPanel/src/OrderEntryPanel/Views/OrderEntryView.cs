/*
 * Base view for an order-entry panel that builds its sub-controllers over one native window's
 * browser, binds their properties to the view's data context, and keeps two separators' visibility
 * in step with the controls next to them. Initialize assigns every controller field, so it must
 * run before BindContext, OnTimerTick, Localize or Dispose touch them. Subclasses supply the
 * concrete stop-loss and take-profit controllers through two factory methods. The trading-lock
 * properties write their changes straight into the browser HTML by element id, and Dispose unhooks
 * the handlers, disposes each controller and drops the browser reference.
 */
extern alias SDK;

using System.Collections.Generic;
using System.ComponentModel;
using global::OrderEntryPanel.Converters;
using global::OrderEntryPanel.ViewControllers;
using global::OrderEntryPanel.ViewControllers.Brackets.Multiple;
using global::OrderEntryPanel.ViewControllers.Brackets.Single;
using SDK::TradingPlatform.BusinessLayer;
using SDK::TradingPlatform.BusinessLayer.DataBinding;
using SDK::TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using SDK::TradingPlatform.PresentationLayer.Plugins;
using SDK::TradingPlatform.PresentationLayer.Plugins.OrderEntry;
using SDK::TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace OrderEntryPanel.Views
{
	public abstract class OrderEntryView : BindableView, IOrderEntryView
	{
		/// <summary>
		/// Element ids in the panel HTML: the CLASS_BLOCKED css class is toggled on ID_BUTTONS and
		/// the lock text is written into ID_BUTTONS_TEXT.
		/// </summary>
		private const string ID_BUTTONS = "buttons";
		private const string ID_BUTTONS_TEXT = "buttons_text";
		private const string CLASS_BLOCKED = "blocked";
		private bool isTradingLocked;
		private string lockTradingText;

		protected AccountLookupViewController AccountLookup;
		private SeparatorViewController lookupSeparator;

		protected SettingItemContainerViewController OrderTypeSettingsContainer;

		protected RadioButtonSwitcherViewController BracketsModeSwitcher;
		protected MultipleBracketsViewController MultipleSlTpButton;
		protected IBracketViewController StopLossController;
		protected IBracketViewController TakeProfitController;
		private SeparatorViewController bracketsSeparator;

		private OrderPlacingStrategyViewController placingStrategyController;

		private IHTMLNativeControl browser;

		[Bindable("isTradingLocked")]
		public bool IsTradingLocked
		{
			get { return isTradingLocked;}
			set
			{
				SetValue(ref isTradingLocked, value);

				// The browser is null before Initialize and after Dispose, so the HTML update is
				// skipped then while the value is still stored; true adds the "blocked" class and
				// false removes it.
				browser?.UpdateHtml(
					ID_BUTTONS,
					value ? HtmlAction.Add : HtmlAction.Remove,
					CLASS_BLOCKED);
			}
		}

		[Bindable("tradingLockedText")]
		public string LockTradingText
		{
			get { return lockTradingText;}
			set
			{
				SetValue(ref lockTradingText, value);
				// Replaces the text of the buttons_text element with the new value, including when
				// it is null.
				browser?.UpdateHtml(ID_BUTTONS_TEXT, HtmlAction.UpdateText, value);
			}
		}

		/// <summary>
		/// Each factory is called once from Initialize with the window's browser, and the result is
		/// initialized, populated and subscribed like the other controllers.
		/// </summary>
		private protected abstract IBracketViewController CreateStopLossViewController(IHtmlBindable browser);
		private protected abstract IBracketViewController CreateTakeProfitViewController(IHtmlBindable browser);
		/// <summary>
		/// By default the lookup separator is shown exactly when the account lookup is visible;
		/// subclasses can override this rule.
		/// </summary>
		private protected virtual bool IsLookupSeparatorVisible => AccountLookup.Visible;

		public virtual void Initialize(INativeWindow window)
		{
			browser = window.Browser;

			// Each controller follows the same steps: construct it with the browser and its HTML
			// element id, Initialize, Populate, then subscribe to PropertyChanged where its
			// visibility matters.
			AccountLookup = new AccountLookupViewController(window.Browser, "account_lookup");
			AccountLookup.Initialize();
			AccountLookup.Populate();
			AccountLookup.PropertyChanged += LookupOnPropertyChanged;

			lookupSeparator = new SeparatorViewController(window.Browser, "lookup_separator");
			lookupSeparator.Initialize();
			lookupSeparator.Populate();

			OrderTypeSettingsContainer = new SettingItemContainerViewController(window.Browser, "order_type_parameters");
			OrderTypeSettingsContainer.Initialize();

			BracketsModeSwitcher = new RadioButtonSwitcherViewController(window.Browser, "brackets_mode");
			BracketsModeSwitcher.Initialize();
			// Item values are BracketsMode members cast to int, and SetLabel uses the same ints,
			// so Single is shown as "Simple".
			BracketsModeSwitcher.Items = new List<SelectItem>
			{
				new SelectItem("Single", (int)BracketsMode.Single),
				new SelectItem("Multi", (int)BracketsMode.Multi)
			};
			BracketsModeSwitcher.SetLabel((int)BracketsMode.Single, "Simple");
			BracketsModeSwitcher.SetLabel((int)BracketsMode.Multi, "Multi");
			BracketsModeSwitcher.Populate();
			// The switcher, the multi button and both bracket controllers share one handler, so
			// the brackets separator is recomputed whenever any of them changes visibility.
			BracketsModeSwitcher.PropertyChanged += BracketsOnPropertyChanged;

			MultipleSlTpButton = new MultipleBracketsViewController(window.Browser);
			MultipleSlTpButton.Initialize();
			MultipleSlTpButton.Populate();
			MultipleSlTpButton.PropertyChanged += BracketsOnPropertyChanged;

			StopLossController = CreateStopLossViewController(window.Browser);
			StopLossController.Initialize();
			StopLossController.Populate();
			StopLossController.PropertyChanged += BracketsOnPropertyChanged;

			TakeProfitController = CreateTakeProfitViewController(window.Browser);
			TakeProfitController.Initialize();
			TakeProfitController.Populate();
			TakeProfitController.PropertyChanged += BracketsOnPropertyChanged;

			bracketsSeparator = new SeparatorViewController(window.Browser, "brackets_separator");
			bracketsSeparator.Initialize();
			bracketsSeparator.Populate();

			placingStrategyController = new OrderPlacingStrategyViewController(window.Browser);
			placingStrategyController.Initialize();
			placingStrategyController.Populate();
		}

		protected override void BindContext()
		{
			base.BindContext();

			Bind("isTradingLocked").ApplyValue();
			Bind("tradingLockedText").ApplyValue();

			// In the three-argument form the controller property comes first and the context
			// property second, so the lookup's "visible" follows "showAccountLookup".
			Bind(AccountLookup, "visible", "showAccountLookup").ApplyValue();
			Bind(AccountLookup, "account").ApplyValue();
			// The lookup's connection id is not bound directly; it is derived from the context's
			// symbol by the converter.
			Bind(AccountLookup,
				"connectionId",
				"symbol").WithConvertor(new SymbolToConnectionIdConverter()).ApplyValue();

			Bind(OrderTypeSettingsContainer, "settings",
				"additionalParameters").ApplyValue();
			Bind(OrderTypeSettingsContainer,
					"command",
					"orderSettingsChangedCommand")
				.ApplyValue();

			Bind(BracketsModeSwitcher, "visible", "isMultiBracketAllowed")
				.ApplyValue();
			Bind(BracketsModeSwitcher, "selectedItem", "bracketMode")
				.WithConvertor(new BracketsModeToSelectItemConverter())
				.ApplyValue();

			// The multi button is visible only in Multi mode, while BindStopLoss and
			// BindTakeProfit show the single controllers only in Single mode, so the mode decides
			// which set appears.
			Bind(MultipleSlTpButton, "visible", "bracketMode")
				.WithConvertor(new BracketsModeToBooleanConverter(BracketsMode.Multi))
				.ApplyValue();
			Bind(MultipleSlTpButton, "symbol").ApplyValue();
			Bind(MultipleSlTpButton, "stopLossItems").ApplyValue();
			Bind(MultipleSlTpButton, "takeProfitItems").ApplyValue();
			// Quantity is read out of the additionalParameters settings by the name "Quantity" as
			// a double.
			Bind(MultipleSlTpButton, "quantity", "additionalParameters")
				.WithConvertor(new OrderSettingsToValueConverter<double>("Quantity"))
				.ApplyValue();

			BindStopLoss(StopLossController);
			BindTakeProfit(TakeProfitController);

			Bind(placingStrategyController, "orderPlacingStrategy").ApplyValue();
			Bind(placingStrategyController, "orderPlacingStrategySettingsWrapper").ApplyValue();
		}

		private protected virtual void BindStopLoss(IBracketViewController controller)
		{
			Bind(controller,
					"show",
					"bracketMode")
				.WithConvertor(new BracketsModeToBooleanConverter(BracketsMode.Single))
				.ApplyValue();
			Bind(controller,
				"symbol"
			);
			Bind(controller,
				"account"
			);
			Bind(controller,
					"bracket",
					"stopLossItems")
				.WithConvertor(new SlTpHolderCollectionConverter())
				.WithPredicate(e => e != controller || controller.Visible);
		}

		private protected virtual void BindTakeProfit(IBracketViewController controller)
		{
			Bind(controller,
					"show",
					"bracketMode")
				.WithConvertor(new BracketsModeToBooleanConverter(BracketsMode.Single))
				.ApplyValue();
			Bind(controller,
				"symbol"
			);
			Bind(controller,
				"account"
			);
			Bind(controller,
					"bracket",
					"takeProfitItems")
				.WithConvertor(new SlTpHolderCollectionConverter())
				.WithPredicate(e => e != controller || controller.Visible);
		}

		/// <summary>
		/// Forwards the tick only to the stop-loss, take-profit and placing-strategy controllers.
		/// </summary>
		public virtual void OnTimerTick()
		{
			StopLossController.OnTimerTick();
			TakeProfitController.OnTimerTick();
			placingStrategyController.OnTimerTick();
		}

		public virtual void Localize()
		{
			// Only the account label and the two bracket controllers are localized here.
			AccountLookup.Label = loc._("Account");
			StopLossController.Localize();
			TakeProfitController.Localize();
		}

		public override void Dispose()
		{
			// Each handler is removed before its controller is disposed, because the handlers read
			// the Visible state of several controllers at once.
			AccountLookup.PropertyChanged -= LookupOnPropertyChanged;
			AccountLookup.Dispose();

			lookupSeparator.Dispose();

			OrderTypeSettingsContainer.Dispose();

			BracketsModeSwitcher.PropertyChanged -= BracketsOnPropertyChanged;
			BracketsModeSwitcher.Dispose();
			MultipleSlTpButton.PropertyChanged -= BracketsOnPropertyChanged;
			MultipleSlTpButton.Dispose();
			StopLossController.PropertyChanged -= BracketsOnPropertyChanged;
			StopLossController.Dispose();
			TakeProfitController.PropertyChanged -= BracketsOnPropertyChanged;
			TakeProfitController.Dispose();
			bracketsSeparator.Dispose();

			placingStrategyController.Dispose();

			// Clearing the browser makes later sets of IsTradingLocked or LockTradingText skip the
			// HTML update.
			browser = null;

			base.Dispose();
		}

		private protected void LookupOnPropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			// Only Visible changes affect the separator, so every other property change is
			// ignored.
			if (e.PropertyName != nameof(IViewController.Visible))
				return;
			lookupSeparator.Visible = IsLookupSeparatorVisible;
		}

		private void BracketsOnPropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			if (e.PropertyName != nameof(IViewController.Visible))
				return;
			// The separator shows if any one of the four bracket-area controls is visible; for
			// example, with the switcher hidden in Single mode, a visible stop-loss controller
			// still keeps it shown.
			bracketsSeparator.Visible = BracketsModeSwitcher.Visible ||
				MultipleSlTpButton.Visible ||
				StopLossController.Visible ||
				TakeProfitController.Visible;
		}
	}
}

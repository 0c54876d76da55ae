/*
 * Drives a fixed-size FX trading cell that shows a symbol's bid and ask, lets the user pick an
 * account, time in force and quantity, and sends a buy or sell order after a confirmation.
 * Initialize binds view controllers to elements of the window's browser, and Populate fills them;
 * both must run before the CurrentSymbol and CurrentAccount setters, which write to those
 * controllers. Setting CurrentSymbol subscribes to its quotes, redraws prices and spread, picks a
 * default account and refills the time-in-force list. The panel starts in an edit state with
 * symbol and account lookups; applying or cancelling switches it to the normal trading state. Time
 * in force and quantity are exchanged with linked panels as order parameters, with quantity always
 * held in lots.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;

namespace FxCellPanel
{
	// This sample demonstrates how to create FxCell panel plugin
	public sealed class FxCellPanel : Plugin, ILinkable, ILinkingArgumentProvider, ILinkingArgumentHandler
	{
		// This static method returns the basic information about the plugin
		public static PluginInfo GetInfo()
		{
			// Fixed resize mode keeps the window at DefaultSize; the custom properties flag the
			// panel as a symbol provider that users may create by hand.
			return new PluginInfo()
			{
				Name = "FxCellPanel",
				Title = loc.key("FX cell"),
				Group = PluginGroup.Panels,
				ShortName = "FXc",
				SortIndex = 70,
				AllowSettings = false,
				HelpURL = "https://help.mitano.com/trading-panels/fx-cell",
				WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
				{
					ResizeMode = NativeResizeMode.Fixed,
					AllowsTransparency = true,
					AllowDrop = true,
					StickingEnabled = StickyWindowBehavior.InAllTabsAndWindows,
					BindingBehaviour = BindingBehaviour.Native,
					AllowFullScreenButton = false,
					AllowMaximizeButton = false
				},
				CustomProperties = new Dictionary<string, object>(){ { "SYMBOL_PROVIDER", true }, { "ALLOW_MANUAL_CREATION", true } }
			};
		}

		/// <summary>
		/// Each controller wraps one element of the browser window, found by the id passed to its
		/// constructor in Initialize.
		/// </summary>
		private AccountLookupViewController accountController;
		private SymbolLookupViewController symbolController;
		private DropDownViewController tifController;
		private TradingNumericViewController quantityNumeric;
		private ButtonViewController sellButton;
		private ButtonViewController buyButton;
		private ButtonViewController collapserButton;
		private ButtonViewController createButton;
		private ButtonViewController cancelButton;
		private LabelViewController spreadLabel;
		private LabelViewController buySmallLabel;
		private LabelViewController buyBigLabel;
		private LabelViewController sellSmallLabel;
		private LabelViewController sellBigLabel;

		/// <summary>
		/// Tracks whether the hidden block is collapsed; false at start, so the first collapser
		/// click collapses it.
		/// </summary>
		private bool isCollapsed;
		/// <summary>
		/// Chooses the unit of the quantity field: lots when true, units (lots times LotSize) when
		/// false. It stays false until UpdateSettings runs with a symbol set.
		/// </summary>
		private bool displayQuantityInLots;
		/// <summary>
		/// Stays false while the panel is in the edit state, so the Edit header menu item only
		/// shows in the normal state.
		/// </summary>
		private bool allowHeaderMenuItem;
		private TimeInForce tiff;
		/// <summary>
		/// Order quantity in lots, whatever unit the quantity field shows; this value goes into
		/// orders and linking arguments.
		/// </summary>
		private double quantity;
		private Symbol symbol;
		private Account currentAccount;

		private bool IsCollapsed
		{
			get
			{
				return this.isCollapsed;
			}
			set
			{
				// Skipping equal values avoids queuing a redundant browser update.
				if (value == this.isCollapsed)
					return;

				this.isCollapsed = value;

				this.SetCollapserState(value);
			}
		}

		protected override List<NativeMenuItem> HeaderContextMenuItems
		{
			get
			{
				// In the edit state the base menu is returned unchanged, since the panel is
				// already being edited.
				if (!allowHeaderMenuItem)
					return base.HeaderContextMenuItems;

				// The Edit item and a separator are placed ahead of the base items.
				var items = new List<NativeMenuItem>()
				{
					new NativeMenuItem { Action = this.OnHeaderContextMenuClick, Tag = "edit", Text = loc._("Edit") },

					new NativeMenuSeparator(),
				};

				items.AddRange(base.HeaderContextMenuItems);

				return items;
			}
		}

		public override Symbol CurrentSymbol
		{
			get
			{
				return this.symbol;
			}
			set
			{
				// The old symbol is unsubscribed before the field changes, so its quotes no longer
				// redraw this panel.
				if (this.symbol != null)
					this.symbol.NewQuote -= this.Symbol_NewQuote;

				this.symbol = value;

				// The new value is published even when null, so linked panels see the symbol being
				// cleared.
				this.PublishLinking(LinkingScope.Symbol, symbol);

				// Prices are cleared first so labels never keep values from the previous symbol,
				// including when the new symbol is null.
				this.ClearPrices();

				if (this.symbol != null)
				{
					this.symbol.NewQuote += this.Symbol_NewQuote;
					this.PopulateQuantity();
					this.DrawBuy(this.symbol.Ask);
					this.DrawSell(this.symbol.Bid);
					this.DrawSpread();
					// The default account for the new symbol replaces the current one, so an
					// account chosen just before may change here.
					this.ResetAccountAccordingToSelectedSymbol(symbol, this.CurrentAccount);
					var orderType = this.GetOrderType();
					// Unlike Populate, which takes time-in-force values from the market order
					// type, this uses the first regular order type.
					if (orderType != null)
						this.PopulateTifs(orderType.AllowedTifs);
					this.UpdateTitle();
				}

				// Any symbol assignment, null included, leaves the edit state.
				this.SetPanelState(PanelState.Normal);
			}
		}

		public override Account CurrentAccount
		{
			get
			{
				return this.currentAccount;
			}
			set
			{
				this.currentAccount = value;
				// accountController must already exist, so this setter can only run after
				// Initialize.
				this.accountController.SelectedAccount = value;
				this.PublishLinking(LinkingScope.Account, currentAccount);
			}
		}

		public override Size DefaultSize => new Size(181, 158);

		public override void Initialize()
		{
			base.Initialize();

			// Trading status changes refresh the blocking message; Dispose removes this handler.
			Core.Instance.OnTradingStatusChanged += TradingLockedStatusChanged;

			this.CustomPluginTitle = new SymbolInPluginTitle(this);

			this.quantityNumeric = new TradingNumericViewController(this.Window.Browser, "quantity");
			this.quantityNumeric.Initialize();
			quantityNumeric.ValueChanged += OnQuantityChanged;

			this.sellButton = new ButtonViewController(this.Window.Browser, "redButton");
			this.sellButton.Initialize();
			this.sellButton.Click += this.SellButton_Click;

			this.buyButton = new ButtonViewController(this.Window.Browser, "blueButton");
			this.buyButton.Initialize();
			this.buyButton.Click += this.BuyButton_Click;

			this.collapserButton = new ButtonViewController(this.Window.Browser, "collapser");
			this.collapserButton.Initialize();
			this.collapserButton.Click += this.OnCollapserButtonClick;

			this.spreadLabel = new LabelViewController(this.Window.Browser, "spread");
			this.spreadLabel.Initialize();
			this.spreadLabel.Text = "0";

			this.createButton = new ButtonViewController(this.Window.Browser, "createButton");
			this.createButton.Initialize();
			this.createButton.Click += OnCreateButtonClick;
			// In the normal layout the Apply button spans full width; the edit state swaps this
			// for a half-width class so Cancel fits beside it.
			this.createButton.RemoveClass("half");
			this.createButton.AddClass("fw");
			this.cancelButton = new ButtonViewController(this.Window.Browser, "cancelButton");
			this.cancelButton.Initialize();
			this.cancelButton.Click += this.OnCancelClick;
			// Cancel stays hidden until the edit state shows it.
			this.cancelButton.Visible = false;

			this.InitializeSymbolController();
			this.InitializeAccountController();

			this.tifController = new DropDownViewController(this.Window.Browser, "tif");
			this.tifController.Initialize();
			this.tifController.ValueChanged += this.TifController_ValueChanged;

			this.buySmallLabel = new LabelViewController(this.Window.Browser, "buySmall");
			this.buySmallLabel.Initialize();

			this.buyBigLabel = new LabelViewController(this.Window.Browser, "buyBig");
			this.buyBigLabel.Initialize();

			this.sellBigLabel = new LabelViewController(this.Window.Browser, "sellBig");
			this.sellBigLabel.Initialize();

			this.sellSmallLabel = new LabelViewController(this.Window.Browser, "sellSmall");
			this.sellSmallLabel.Initialize();

			// Linking is limited to symbol, account and order parameters; the ILinkable members
			// below read this service.
			this.RegisterService<LinkingPluginService>(s => s.AllowedScopes = new[] { LinkingScope.Symbol, LinkingScope.Account, LinkingScope.OrderParameters }); //add support for symbol, account and order parameters linking
		}

		public override void Populate(PluginParameters args = null)
		{
			base.Populate(args);

			// Each controller is populated before any values are written to it below.
			this.sellButton.Populate();
			this.buyButton.Populate();
			this.tifController.Populate();
			this.quantityNumeric.Populate();
			this.collapserButton.Populate();
			this.createButton.Populate();
			this.cancelButton.Populate();
			this.spreadLabel.Populate();
			this.buySmallLabel.Populate();
			this.buyBigLabel.Populate();
			this.sellSmallLabel.Populate();
			this.sellBigLabel.Populate();
			this.accountController.Populate();

			// An account given in the parameters is stored first, so it is offered as the
			// preferred account when the symbol's default account is resolved.
			if (args?.GetParam("ACCOUNT") is Account account)
			{
				this.currentAccount = account;
				this.ResetAccountAccordingToSelectedSymbol(this.CurrentSymbol, this.CurrentAccount);
			}
			else
				this.ResetAccountAccordingToSelectedSymbol(this.CurrentSymbol, this.CurrentAccount);

			if (this.CurrentSymbol == null)
				this.PopulateTifs(null);
			else
			{
				// When the symbol has no allowed order types or no market order type, null is
				// passed and the time-in-force list ends up empty.
				var availableTifs = this.CurrentSymbol.GetAlowedOrderTypes(OrderTypeUsage.Order)?.
				FirstOrDefault(ot => ot is MarketOrderType)?.AllowedTifs;

				this.PopulateTifs(availableTifs);
			}

			if (this.CurrentAccount != null)
				this.accountController.SelectedAccount = this.CurrentAccount;

			// The edit-panel lookups are synced to the current symbol and account, since the panel
			// opens in the edit state.
			this.UpdateAccountAndSymbolAtEditPanel();

			this.UpdatePanelTradingSate();

			this.Localize();
		}

		public override void Dispose()
		{
			// Null-conditional calls allow Dispose to run even if Initialize did not finish.
			this.quantityNumeric?.Dispose();
			this.collapserButton?.Dispose();
			this.createButton?.Dispose();
			this.cancelButton?.Dispose();
			this.spreadLabel?.Dispose();
			this.sellButton?.Dispose();
			this.buyButton?.Dispose();
			this.buySmallLabel?.Dispose();
			this.buyBigLabel?.Dispose();
			this.sellSmallLabel?.Dispose();
			this.sellBigLabel?.Dispose();
			this.accountController?.Dispose();
			// The handler is detached before disposal so no value change reaches a disposed panel.
			if (this.symbolController != null)
			{
				this.symbolController.ValueChanged -= this.SymbolController_ValueChanged;
				this.symbolController.Dispose();
			}
			
			Core.Instance.OnTradingStatusChanged -= TradingLockedStatusChanged;

			if (this.symbol != null)
				this.symbol.NewQuote -= this.Symbol_NewQuote;
			this.tifController?.Dispose();
			base.Dispose();
		}

		protected override void ShowContextMenu(NativeContextMenu contextMenu)
		{
			// The layout item is hidden before the menu opens.
			if (this.LayoutItem != null)
				this.LayoutItem.Visible = false;

			base.ShowContextMenu(contextMenu);
		}

		public override void Localize()
		{
			base.Localize();

			this.UpdateTitle();
			this.sellButton.Tooltip = loc._("Sell");
			this.buyButton.Tooltip = loc._("Buy");
			this.tifController.Tooltip = loc._("Time in force");
			this.spreadLabel.Tooltip = loc._("Spread, ticks");
			this.createButton.Text = loc._("Apply");
			this.cancelButton.Text = loc._("Cancel");

			// Refreshed again here because its message text comes from constants that may need the
			// new language.
			this.UpdatePanelTradingSate();
		}

		public override void UpdateSettings()
		{
			base.UpdateSettings();

			// The unit setting depends on the symbol type, so it is only refreshed when a symbol
			// is set.
			if (this.CurrentSymbol != null)
				displayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(this.CurrentSymbol.SymbolType);
			// The stored quantity is in lots and is converted to the field's unit again, so
			// switching units keeps the same order size.
			this.PopulateQuantity(this.quantity);
		}

		protected override List<Type> DragDropSupportedTypes
		{
			get
			{
				// The panel additionally accepts dragged objects exposing a current symbol or
				// account.
				var items = base.DragDropSupportedTypes;
				items.Add(typeof(ICurrentSymbol));
				items.Add(typeof(ICurrentAccount));

				return items;
			}
		}

		private void OnCancelClick(object obj, EventArgs e)
		{
			// Leaves the edit state without applying the lookups, so symbol and account stay as
			// they were.
			SetPanelState(PanelState.Normal);
		}

		private void OnQuantityChanged(ViewController viewController)
		{
			// Field values are converted to lots: with LotSize 100000 and units shown, 250000
			// becomes 2.5; in lots mode the value is taken as is.
			this.quantity = this.displayQuantityInLots ?
								 (double)this.quantityNumeric.Value :
								 (double)(this.quantityNumeric.Value / (decimal)this.symbol.LotSize);

			// Each quantity change is pushed to linked panels at once.
			this.PublishLinking(LinkingScope.OrderParameters, this.GetOrderEntryLinkingArgument());
		}

		private OrderType GetOrderType()
		{
			var symbol = this.CurrentSymbol;

			if (symbol == null)
				return null;

			var orderTypes = symbol.GetAlowedOrderTypes(OrderTypeUsage.Order);

			if (orderTypes == null)
				return null;

			// The first order type whose behavior is Regular is used for both validation and
			// confirmation; null means the symbol cannot be traded here.
			return orderTypes.FirstOrDefault(ot => ot.Behavior == OrderTypeBehavior.Regular);
		}

		private PlaceOrderRequestParameters GetOrderParams(Side side, OrderType orderType)
		{
			// The parameters are built from the panel's state at the moment of the click.
			return new PlaceOrderRequestParameters()
			{
				Account = this.CurrentAccount,
				Symbol = this.CurrentSymbol,
				OrderTypeId = orderType?.Id,
				Quantity = quantity,
				Side = side,
				TimeInForce = this.tiff,
				SendingSource = "FX Cell"
			};
		}

		private void SellButton_Click(object sender, EventArgs e)
		{
			// A strictly disabled trading status ends the click silently, with no message.
			if (Core.Instance.TradingStatus == TradingStatus.StrictlyDisabled)
				return;

			var orderType = this.GetOrderType();
			var orderParams = this.GetOrderParams(Side.Sell, orderType);

			// Validate fails when GetOrderType is null, which keeps the GetConfirmMessage call
			// below from running without an order type.
			if (!Validate(orderParams))
				return;

			var tradingConfirmationMessage = orderType.GetConfirmMessage(orderParams, new FormatSettings()
			{
				DisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(orderParams.Symbol.SymbolType)
			});

			// The order is placed only on Yes; orderParams is captured when the button is clicked,
			// so edits made while the dialog is open are not sent.
			Application.Instance.Notifications.ShowConfirmation(tradingConfirmationMessage, result =>
			{
				if (result == MessageBoxResult.Yes)
					Core.Instance.PlaceOrder(orderParams);
			}, Const.ConfirmationSettingName);
		}

		private void BuyButton_Click(object sender, EventArgs e)
		{
			// Mirrors SellButton_Click with the buy side.
			if (Core.Instance.TradingStatus == TradingStatus.StrictlyDisabled)
				return;

			var orderType = this.GetOrderType();
			var orderParams = this.GetOrderParams(Side.Buy, orderType);

			if (!Validate(orderParams))
				return;

			var tradingConfirmationMessage = orderType.GetConfirmMessage(orderParams, new FormatSettings()
			{
				DisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(orderParams.Symbol.SymbolType)
			});

			Application.Instance.Notifications.ShowConfirmation(tradingConfirmationMessage, result =>
			{
				if (result == MessageBoxResult.Yes)
					Core.Instance.PlaceOrder(orderParams);
			}, Const.ConfirmationSettingName);
		}

		private void OnCollapserButtonClick(object sender, EventArgs e)
		{
			this.IsCollapsed = !this.IsCollapsed;
		}

		/// <summary>
		/// Each quote redraws from the symbol's current Ask and Bid rather than from the quote
		/// argument.
		/// </summary>
		private void Symbol_NewQuote(Symbol symbol, Quote quote)
		{
			this.DrawBuy(symbol.Ask);
			this.DrawSell(symbol.Bid);
			this.DrawSpread();
		}

		private void OnCreateButtonClick(object sender, EventArgs e)
		{
			// The account is set first, but the CurrentSymbol setter then resolves the symbol's
			// default account and may replace it.
			this.CurrentAccount = this.accountController.SelectedAccount;
			this.CurrentSymbol = this.symbolController.SelectedSymbol;

			this.SetPanelState(PanelState.Normal);
		}

		private void TifController_ValueChanged(ViewController viewController)
		{
			// Items without a TimeInForce value are ignored, and the previous tiff stays in
			// effect.
			if (this.tifController.SelectedItem?.Value is not TimeInForce tiff)
			{
				return;
			}

			this.tiff = tiff;

			this.PublishLinking(LinkingScope.OrderParameters, this.GetOrderEntryLinkingArgument());
		}

		private void SymbolController_ValueChanged(ViewController viewController)
		{
			var symbol = symbolController.SelectedSymbol;
			// The edit-panel account follows the symbol picked in the lookup, before Apply is
			// pressed.
			ResetAccountAccordingToSelectedSymbol(symbol, accountController?.SelectedAccount);
		}

		private void ResetAccountAccordingToSelectedSymbol(Symbol symbol, Account currentAccount)
		{
			if (accountController == null)
				return;

			// GetDefaultAccount receives the current account as a hint; a null symbol gives a null
			// account.
			var account = symbol?.GetDefaultAccount(currentAccount);
			if (account != null)
			{
				// Comparing first avoids reassigning the same connection or account to the lookup.
				if (accountController.ConnectionId != account.ConnectionId)
					accountController.ConnectionId = account.ConnectionId;
				if (accountController.SelectedAccount != account)
					accountController.SelectedAccount = account;

				this.CurrentAccount = account;
			}
			else
			{
				// With no default account the lookup is pointed at a fixed connection id and the
				// panel account is cleared.
				accountController.ConnectionId = "CUSTOM_SYMBOL_CONNECTION";
				this.CurrentAccount = null;
			}
		}

		private bool Validate(OrderRequestParameters requestParameters)
		{
			// No order type gives false without a message; the blocking message from
			// UpdatePanelTradingSate covers that case.
			var orderType = this.GetOrderType();

			if (orderType == null)
				return false;

			var validateResult = orderType.ValidateOrderRequestParameters(requestParameters);

			if (validateResult.State == ValidateState.Fail)
			{
				Application.Instance.Notifications.ShowError(validateResult.Reason);
				return false;
			}
			// Field errors are checked after the order type's own checks, so only one error is
			// shown per click.
			if (!string.IsNullOrEmpty(this.quantityNumeric.Error))
			{
				Application.Instance.Notifications.ShowError(this.quantityNumeric.Error);

				return false;
			}

			return true;
		}

		public override bool AllowSaveTemplates
		{
			get
			{
				return false;
			}
		}

		/// <summary>
		/// Fired by Core when the global trading status changes.
		/// </summary>
		private void TradingLockedStatusChanged(TradingStatus status)
		{
			this.UpdatePanelTradingSate();
		}

		private void UpdatePanelTradingSate()
		{
			// Checks run in priority order, and the first match sets the message: no usable order
			// type, then no connected connection, then non-normal trading status. The first check
			// is skipped in the edit state.
			if (currentPanelState != PanelState.Edit && this.CurrentSymbol != null && GetOrderType() == null)
			{
				this.Window.Browser.UpdateHtml("error_message", HtmlAction.AddCssClass, "blocked");
				this.Window.Browser.UpdateHtml("error_message_text", HtmlAction.SetInnerHtml, Const.TRADING_NOT_ALLOWED_MESSAGE);
				return;
			}

			// With no connections at all, All returns true and the no-connection message is shown.
			if (Core.Instance.Connections.All.All(c => c.State != ConnectionState.Connected))
			{
				this.Window.Browser.UpdateHtml("error_message", HtmlAction.AddCssClass, "blocked");
				this.Window.Browser.UpdateHtml("error_message_text", HtmlAction.SetInnerHtml, Const.NO_CONNECTION_MESSGAE);
				return;
			}

			if (Core.Instance.TradingStatus != TradingStatus.Normal)
			{
				this.Window.Browser.UpdateHtml("error_message", HtmlAction.AddCssClass, "blocked");
				this.Window.Browser.UpdateHtml("error_message_text", HtmlAction.SetInnerHtml, Const.TRADING_LOCKED_MESSAGE);
			}
			else
			{
				// Only a normal trading status with a connection and an order type clears the
				// overlay.
				this.Window.Browser.UpdateHtml("error_message", HtmlAction.RemoveCssClass, "blocked");
				this.Window.Browser.UpdateHtml("error_message_text", HtmlAction.SetInnerHtml, string.Empty);
			}
		}

		/// <summary>
		/// The browser update runs on a thread-pool task; being async void, exceptions are not
		/// returned to the caller.
		/// </summary>
		private async void SetCollapserState(bool state)
		{
			await Task.Run(() =>
			{
				// Collapsed means removing the "open" class from the hidden block.
				if (state)
					this.Window.Browser.UpdateHtml("hiddenBlock", HtmlAction.RemoveCssClass, "open");
				else
					this.Window.Browser.UpdateHtml("hiddenBlock", HtmlAction.AddCssClass, "open");
			});
		}

		/// <summary>
		/// Starts in the edit state, so a new panel first shows the symbol and account lookups.
		/// </summary>
		private PanelState currentPanelState = PanelState.Edit;
		private void SetPanelState(PanelState panelState)
		{
			this.currentPanelState = panelState;

			switch (panelState)
			{
				case PanelState.Normal:
					// Re-enables the Edit header item and reruns the trading checks skipped while
					// editing.
					this.allowHeaderMenuItem = true;
					this.UpdatePanelTradingSate();
					this.Window.Browser.UpdateHtml("edit", HtmlAction.RemoveCssClass, "active");
					break;

				case PanelState.Edit:
					this.allowHeaderMenuItem = false;
					this.cancelButton.Visible = true;
					this.Window.Browser.UpdateHtml("edit", HtmlAction.AddCssClass, "active");
					// Both layout classes are removed before "half" is added, so the button never
					// carries both.
					this.createButton.RemoveClass("half");
					this.createButton.RemoveClass("fw");
					this.createButton.AddClass("half");
					// The lookups are reset to the applied values, discarding earlier unapplied
					// choices.
					this.UpdateAccountAndSymbolAtEditPanel();
					this.UpdatePanelTradingSate();
					break;
			}
		}

		private void UpdateAccountAndSymbolAtEditPanel()
		{
			symbolController.SelectedSymbol = this.CurrentSymbol;
			accountController.SelectedAccount = this.CurrentAccount;
		}

		private void InitializeAccountController()
		{
			this.accountController = new AccountLookupViewController(this.Window.Browser, "account_lookup");
			this.accountController.Initialize();
		}

		private void InitializeSymbolController()
		{
			this.symbolController = new SymbolLookupViewController(this.Window.Browser, "symbol_lookup");
			this.symbolController.Initialize();
			// Selecting a symbol in the lookup immediately re-resolves the lookup's account.
			this.symbolController.ValueChanged += SymbolController_ValueChanged;
		}

		private void DrawSpread()
		{
			// Spread is written with zero decimal places; the tooltip labels it in ticks.
			this.spreadLabel.Text = this.symbol.Spread.Format(0);
		}

		private void DrawBuy(double price)
		{
			if (!double.IsNaN(price))
			{
				// The formatted price is split; the first part goes to the small label and the
				// last to the big label. If the split yields a single part, both labels show it.
				var priceParts = Utils.PriceParcer(this.symbol.FormatPrice(price));

				this.buySmallLabel.Text = priceParts.First();
				this.buyBigLabel.Text = priceParts.Last();
			}
			else
			{
				// A NaN price, meaning no quote, leaves the small label empty and puts a
				// placeholder in the big one.
				this.buySmallLabel.Text = string.Empty;
				this.buyBigLabel.Text = Const.NOT_ASSIGNED;
			}
		}

		private void DrawSell(double price)
		{
			if (!double.IsNaN(price))
			{
				var priceParts = Utils.PriceParcer(this.symbol.FormatPrice(price));

				// Same split as DrawBuy, applied to the bid labels.
				this.sellSmallLabel.Text = priceParts.First();
				this.sellBigLabel.Text = priceParts.Last();
			}
			else
			{
				this.sellSmallLabel.Text = string.Empty;
				this.sellBigLabel.Text = Const.NOT_ASSIGNED;
			}
		}

		private void ClearPrices()
		{
			this.buySmallLabel.Text = string.Empty;
			this.buyBigLabel.Text = string.Empty;
			this.sellSmallLabel.Text = string.Empty;
			this.sellBigLabel.Text = string.Empty;
		}

		private void PopulateTifs(IEnumerable<TimeInForce> allowedTifs)
		{
			if (this.tifController == null)
				return;

			// The list and selection are cleared first, so a null input leaves an empty list with
			// nothing selected.
			this.tifController.Items.Clear();
			this.tifController.SelectedItem = null;

			var comboItems = new List<ComboItem>();

			ComboItem defaultItem = null;

			if (allowedTifs != null)
			{
				foreach (var allowedTif in allowedTifs)
				{
					// GoodTillCrossing is never offered.
					if (allowedTif == TimeInForce.GoodTillCrossing)
						continue;

					var comboItem = new ComboItem(allowedTif.ToString(), allowedTif);

					// The first value kept becomes the selection, following the order given by
					// allowedTifs.
					if (defaultItem == null)
						defaultItem = comboItem;

					comboItems.Add(comboItem);
				}
			}

			if (defaultItem == null && comboItems.Count > 0)
				defaultItem = comboItems[0];

			// Setting SelectedItem may raise ValueChanged, which updates tiff through
			// TifController_ValueChanged.
			this.tifController.Items = comboItems;
			this.tifController.SelectedItem = defaultItem;
		}

		private void PopulateQuantity(double? value = null)
		{
			if (this.quantityNumeric == null)
				return;

			// With no symbol or a fake one, only the value is zeroed and the limits from the last
			// real symbol stay.
			if (this.CurrentSymbol is null || this.CurrentSymbol.State == BusinessObjectState.Fake)
			{
				this.quantityNumeric.Value = decimal.Zero;
				return;
			}

			// Lot values are multiplied into the field unit: MinLot 0.01 with LotSize 100000 in
			// units mode gives a minimum of 1000.
			decimal conversionCoef = displayQuantityInLots ? 1 : (decimal)this.CurrentSymbol.LotSize;
			decimal qtyStep = displayQuantityInLots ? (decimal)this.CurrentSymbol.LotStep : (decimal)this.CurrentSymbol.NotionalValueStep;

			this.quantityNumeric.Minimum = (decimal)this.CurrentSymbol.MinLot * conversionCoef;
			this.quantityNumeric.Maximum = (decimal)this.CurrentSymbol.MaxLot * conversionCoef;
			// The step is already in the field's unit (NotionalValueStep is in units), so it is not scaled again.
			this.quantityNumeric.Increment = qtyStep;
			// Decimal places follow the step's precision, so a step of 0.01 shows two decimals.
			this.quantityNumeric.DecimalPlaces = qtyStep.GetValuePrecision();
			// The value is read as lots; without one the field resets to the symbol's minimum lot.
			this.quantityNumeric.Value = value.HasValue ? (decimal)value.Value * conversionCoef : (decimal)this.CurrentSymbol.MinLot * conversionCoef;
		}

		private void OnHeaderContextMenuClick(NativeMenuItem item)
		{
			// Only the "edit" tag is handled; other tags do nothing.
			if (item.Tag.ToString() == "edit")
				SetPanelState(PanelState.Edit);
		}

		#region ILinkable stuffs

		/// <summary>
		/// Linking state comes from the service registered in Initialize, so it cannot be read
		/// before then.
		/// </summary>
		public LinkingState LinkingState => this.GetService<LinkingPluginService>().LinkingState;

		public event EventHandler<LinkingEntityEventArgs> LinkingStateChanged
		{
			add
			{
				this.GetService<LinkingPluginService>().LinkingStateChanged += value;
			}
			remove
			{
				this.GetService<LinkingPluginService>().LinkingStateChanged -= value;
			}
		}

		public bool TryGetLinkingArgument(LinkingScope scope, out object argument)
		{
			argument = null;

			switch (scope)
			{
				// Only the order-parameters scope has a value to provide; other scopes return
				// false with a null argument.
				case OrderParametersLinkingScope:
					argument = this.GetOrderEntryLinkingArgument();
					return true;

				default:
					return false;
			}
		}

		public bool HandleLinkingArgument(LinkingScope scope, object argument)
		{
			switch (scope)
			{
				case OrderParametersLinkingScope:

					var arg = argument as OrderEntryLinkingArgument;

					// A missing or wrong argument is still reported as handled.
					if (arg is not null && arg.OrderParameters is not null)
					{
						if (arg.OrderParameters.TryGetValue<TimeInForce>("Time in force", out var tif))
						{
							this.tifController.SetValue(tif);
						}

						if (arg.OrderParameters.TryGetValue<double>("Quantity", out var quantity))
						{
							// The incoming quantity is treated as lots and converted to the
							// field's unit by PopulateQuantity.
							this.PopulateQuantity(quantity);
						}
					}

					return true;

				default:
					return false;
			}
		}

		private OrderEntryLinkingArgument GetOrderEntryLinkingArgument()
		{
			// The setting names match the keys read in HandleLinkingArgument; time in force is
			// sent as its integer value.
			return new OrderEntryLinkingArgument()
			{
				OrderParameters = new List<SettingItem>
				{
					new SettingItemInteger("Time in force", (int)this.tiff),
					new SettingItemDouble("Quantity", this.quantity),
				}
			};
		}

		#endregion
	}
}

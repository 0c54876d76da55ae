/*
 * Edits an existing order: the base order-entry flow builds the form, and this class overlays the
 * order's own additional values, enables or hides fields per trading rules, and turns the request
 * into a modify request that carries the order id. It listens for removal of core orders and local
 * orders from construction until Dispose, and it closes with a message if the edited order
 * disappears. Order is set to null before submitting, cancelling or reacting to a removal, so a
 * removal event that arrives afterwards finds no order and shows nothing.
 */
using System.Collections.Generic;
using OrderEntryPanel.Resources;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.LocalOrders;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Browser;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;

namespace OrderEntryPanel.ViewModels.ModifyScreens;

public class ModifyOrderViewModel : RegularOrderEntryViewModel
{
	private Side _side;
	private bool _allowModifyOrderType;
	private IOrder _order;

	[Bindable("side")] private Side Side
	{
		get => _side;
		set => SetValue(ref _side, value);
	}

	[Bindable("allowModifyOrderType")] private bool AllowModifyOrderType
	{
		get => _allowModifyOrderType;
		set
		{
			SetValue(ref _allowModifyOrderType, value);
			Window?.Browser?.UpdateHtml("order_type", AllowModifyOrderType ? HtmlAction.Display : HtmlAction.Hide);
		}
	}

	[Bindable("order")]
	public IOrder Order
	{
		get => _order;
		set
		{
			// SetValue reports no change when the same order is assigned, so Side is refreshed
			// only on a real change and is kept as it is when Order becomes null.
			if (!SetValue(ref _order, value))
				return;

			if (Order != null)
				Side = Order.Side;
		}
	}

	public ModifyOrderViewModel()
	{
		Core.Instance.OrderRemoved += CoreOnOrderRemoved;
		Core.Instance.LocalOrders.Updated += LocalOrdersOnUpdated;
	}

	private protected override void OnPopulate(OrderEntryModel model)
	{
		base.OnPopulate(model);

		// Settings come from the model's order parameters, are updated with the model's additional
		// parameters, and are passed straight to the list overload.
		var settings = OrderType.GetOrderSettings(model.OrderParameters,
			new FormatSettings { DisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(model.OrderParameters.Symbol.SymbolType) });
		settings.UpdateValues(model.OrderParameters.AdditionalParameters);
		PopulateOrderTypeSettings(settings);
		AllowModifyOrderType = Core.Instance.RulesManager.IsAllowed("Allow modify order type", Account).Status == TradingOperationStatus.Allowed;
	}

	private protected override void PopulateOrderType()
	{
		var types = GetAllowedOrderTypes();
		OrderTypes = types;
	}

	private protected override void PopulateOrderTypeSettings()
	{
		// While populating, the list overload fills the settings, so the base rebuild is skipped.
		if (IsPopulatingNow)
			return;

		base.PopulateOrderTypeSettings();
	}

	private protected override void PopulateOrderTypeSettings(IList<SettingItem> settings)
	{
		// The order's own additional values override the defaults when it has any.
		if (Order?.AdditionalInfo is {Count: > 0})
			settings.UpdateValues(Order.AdditionalInfo);

		base.PopulateOrderTypeSettings(settings);

		bool isModifyAmountAllowed = Core.Instance.RulesManager.IsAllowed("Allow modify amount", Account, Symbol, OrderType).Status == TradingOperationStatus.Allowed;
		bool isModifyTifAllowed = Core.Instance.RulesManager.IsAllowed("Allow modify tif", Account, Symbol, OrderType).Status == TradingOperationStatus.Allowed;

		if (AdditionalParameters.TryGetItemByName("Quantity", out SettingItem item))
			item.Enabled = isModifyAmountAllowed;
		if (AdditionalParameters.TryGetItemByName("Total", out item))
			item.Enabled = isModifyAmountAllowed;
		// Balance percent is hidden rather than disabled when amount changes are not allowed.
		if (AdditionalParameters.TryGetItemByName("Balance percent", out item))
			item.Visible = isModifyAmountAllowed;
		if (AdditionalParameters.TryGetItemByName("Time in force", out item))
			item.Enabled = isModifyTifAllowed;
		if (AdditionalParameters.TryGetItemByName("Expiration", out item))
			item.Enabled = isModifyTifAllowed;
	}

	public override OrderRequestParameters GetOrderParameters()
	{
		// Without an order there is nothing to modify, so callers get null.
		if (Order == null)
			return null;

		var result = base.GetOrderParameters();
		if (result is ModifyOrderRequestParameters modify)
			modify.OrderId = Order?.Id;
		return result;
	}

	internal override bool PlaceOrder(OrderRequestParameters requestParameters, System.Action onSuccessCallback = null)
	{
		// Returns true once the confirmation is shown, not when the modification is done; a No
		// answer changes nothing and leaves the window open.
		if (!requestParameters.IsValid())
			return false;

		ShowConfirmation(requestParameters.OrderType.GetConfirmMessage(requestParameters,
				new FormatSettings { DisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(requestParameters.Symbol.SymbolType) }),
			result =>
			{
				if (result != MessageBoxResult.Yes)
					return;

				Order = null;
				Core.Instance.ModifyOrder(requestParameters as ModifyOrderRequestParameters);
				Window.Close();
			}, "ConfirmOrderPositionModification");
		return true;
	}

	public override void Dispose()
	{
		Core.Instance.OrderRemoved -= CoreOnOrderRemoved;
		Core.Instance.LocalOrders.Updated -= LocalOrdersOnUpdated;
		base.Dispose();
	}

	private protected override OrderRequestParameters CreateOrderParameters()
	{
		var parameters = new ModifyOrderRequestParameters(Order);
		// The modify request starts with empty stop-loss and take-profit lists.
		parameters.StopLossItems.Clear();
		parameters.TakeProfitItems.Clear();
		return parameters;
	}

	private void CoreOnOrderRemoved(Order order)
	{
		OnOrderWasRemoved(order);
	}

	private void LocalOrdersOnUpdated(object sender, LocalOrderEventArgs e)
	{
		if (e.Lifecycle != EntityLifecycle.Removed)
			return;

		OnOrderWasRemoved(e.LocalOrder);
	}

	private void OnOrderWasRemoved(ITradingObject tradingObject)
	{
		if (Order == null)
			return;

		// Only the removal of the order being edited closes the screen.
		if (Order.Id != tradingObject.Id)
			return;

		Order = null;
		var messageBoxParameters = new MessageBoxParameters
		{
			Message = loc._("Order was cancelled"),
			Buttons = MessageBoxButton.OK
		};

		Application.Instance.Notifications.ShowMessageBox(messageBoxParameters);
		Window.Close();
	}

	private protected override void OnCancel(object obj)
	{
		Order = null;
		base.OnCancel(obj);
	}
}

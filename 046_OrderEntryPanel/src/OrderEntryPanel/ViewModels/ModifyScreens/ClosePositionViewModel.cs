/*
 * Drives the close-position screen: Populate fills bounded quantity fields from the symbol and the
 * open position, and OnSubmit either reports the current Error or sends a close request and closes
 * the window. Quantities are shown in lots or in units, depending on the platform setting for the
 * symbol type, and GetQuantityInLots converts the shown value back to lots for the request. When
 * the ConfirmPositionClosing setting is the boolean false, Populate submits at once with the full
 * position quantity.
 */
using System.Threading.Tasks;
using OrderEntryPanel.Resources;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Browser;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;

namespace OrderEntryPanel.ViewModels.ModifyScreens;

public class ClosePositionViewModel : PositionViewModel
{
	/// <summary>
	/// Bound to the quantity field; it holds the value in display units, which are lots or units,
	/// not always lots.
	/// </summary>
	private decimal _quantity;
	private decimal _minimum;
	private decimal _maximum;
	private decimal _increment;
	private int _decimalPlaces;
	private string _error;
	private bool _allowClosePositionQuantity;

	[Bindable("quantity")] private decimal Quantity
	{
		get => _quantity;
		set => SetValue(ref _quantity, value);
	}

	[Bindable("minimum")] private decimal Minimum
	{
		get => _minimum;
		set => SetValue(ref _minimum, value);
	}

	[Bindable("maximum")] private decimal Maximum
	{
		get => _maximum;
		set => SetValue(ref _maximum, value);
	}

	[Bindable("increment")] private decimal Increment
	{
		get => _increment;
		set => SetValue(ref _increment, value);
	}

	[Bindable("decimalPlaces")] private int DecimalPlaces
	{
		get => _decimalPlaces;
		set => SetValue(ref _decimalPlaces, value);
	}

	[Bindable("error")] private string Error
	{
		get => _error;
		set => SetValue(ref _error, value);
	}

	private protected virtual string ConfirmationHeaderText => "Close position.";

	[Bindable("allowClosePositionQuantity")] private bool AllowClosePositionQuantity
	{
		get => _allowClosePositionQuantity;
		set
		{
			SetValue(ref _allowClosePositionQuantity, value);
			// Shows or hides the quantity input each time the flag is set, so a rule that forbids
			// partial closing leaves only the full quantity.
			Window?.Browser?.UpdateHtml("quantity", AllowClosePositionQuantity ? HtmlAction.Display : HtmlAction.Hide);
		}
	}

	public override void Populate(OrderEntryModel model)
	{
		base.Populate(model);

		bool displayInLots = Application.Instance.NeedDisplayQuantityInLots(Symbol.SymbolType);
		// Example: in units with LotSize 100, MinLot 0.01 and a 2-lot position, Minimum is 1,
		// Maximum and Quantity are 200, and the step is the notional value step.
		decimal multiplier = displayInLots ? decimal.One : (decimal)Symbol.LotSize;
		decimal step = displayInLots ? (decimal)Symbol.LotStep : (decimal)Symbol.NotionalValueStep;
		
		Minimum = (decimal)Symbol.MinLot * multiplier;
		Maximum = (decimal)Position.Quantity * multiplier;
		Increment = step;
		DecimalPlaces = CoreMath.GetValuePrecision(step);
		Quantity = (decimal)Position.Quantity * multiplier;
		AllowClosePositionQuantity = Core.Instance.RulesManager.IsAllowed("Allow partial close position", Position.Account, Position.Symbol).Status == TradingOperationStatus.Allowed;

		object setting = Application.Instance.Settings.GetSettingValue("ConfirmPositionClosing");
		// Returns and leaves the window to the user when the setting is missing, not a bool, or
		// true; only an explicit false submits here.
		if (setting is not bool needConfirmClose || needConfirmClose)
			return;
		
		OnSubmit(null);
	}

	private protected override void OnSubmit(object obj)
	{
		// A non-empty Error keeps the window open and only shows the message.
		if (!string.IsNullOrEmpty(Error))
			Application.Instance.Notifications.ShowError(Error);
		else
		{
			SubmitAction();
			Window.Close();
		}
	}


	private protected virtual void SubmitAction()
	{
		// Quantity and position are read before the null check and before the background task, so
		// the request uses the values shown at submit time.
		double quantityInLots = GetQuantityInLots();
		var position = Position;
		if (position == null)
			return;
		
		Task.Factory.StartNew(() =>
		{
			Core.Instance.ClosePosition(new ClosePositionRequestParameters
			{
				Position = position,
				CloseQuantity = quantityInLots,
				SendingSource = "Close Position Screen"
			});
			Position = null;
		});
	}

	private string GetConfirmationMessageText()
	{
		return $"{ConfirmationHeaderText} " +
		       $"#{Position?.Id ?? "N/A"} {Symbol.FormatQuantity(GetQuantityInLots(), Application.Instance.NeedDisplayQuantityInLots(Symbol.SymbolType))} {Symbol} " +
		       $"for {Account}?";
	}

	private protected double GetQuantityInLots()
	{
		// Reverses the Populate scaling: 200 units with LotSize 100 gives 2 lots, while in lot
		// display the value passes through unchanged.
		return Application.Instance.NeedDisplayQuantityInLots(Symbol.SymbolType) ? (double)Quantity : (double)(Quantity / (decimal)Symbol.LotSize);
	}
}

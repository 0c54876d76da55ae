/*
 * Decides whether the adjust SL/TP button is enabled. It finds the first open position for the
 * panel's symbol and account, then sorts that account's opposite-side orders on the symbol by
 * where their execution price sits against the position's open price. The button turns off when
 * one order, or one grouped pair, already covers the whole position quantity.
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using System.Linq;
using OrderEntryPanel.ViewModels;
using TradingPlatform.BusinessLayer;

public class AdjustSlTpButtonAction : ButtonAction
{
	public AdjustSlTpButtonAction(Action<object> action) : base("adjust_sl_tp", action)
	{
		this.ContextMenuName = "Adjust SL/TP";
		this.SettingsText = "Show adjust SL/TP";
		this.FullText = "Adjust SL/TP";
		this.SlimText = "AST";
		this.Tooltip = "Adjust SL/TP";
	}

	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
	{
		// Needs a symbol and an account, hedging on at least one of them, and both open positions
		// and open orders; failing any of these returns before Core.Instance is scanned.
		if (!base.IsAllowed(viewModel)
			|| (viewModel.Symbol is null
				|| viewModel.Account is null
				|| (viewModel.Symbol.NettingType != NettingType.Hedging && viewModel.Account.NettingType != NettingType.Hedging)
				|| !viewModel.AllowedOperations.HaveOpenPositions
				|| !viewModel.AllowedOperations.HaveOpenOrders))
		{
			return false;
		}

		// Only the first matching position is examined, even if several exist.
		var position = Core.Instance.Positions.FirstOrDefault(p => SymbolExtensions.IsSameAs(viewModel.Symbol, p.Symbol) && p.Account.Equals(viewModel.Account));
		if (position is null)
		{
			return false;
		}

		// Holds opposite-side orders priced past the open price on the position's losing side. For
		// a long opened at 100, a sell at 95 lands here, a sell at 105 goes to the next list, and
		// a sell at exactly 100 lands in neither.
		var buyOrders = Core.Instance.Orders.Where(o => SymbolExtensions.IsSameAs(viewModel.Symbol, o.Symbol)
				&& o.Account.Equals(position.Account)
				&& o.Side != position.Side
				&& (o.Side == Side.Buy ? o.GetExecutionPrice() > position.OpenPrice : o.GetExecutionPrice() < position.OpenPrice)).ToList();
		var sellOrders = Core.Instance.Orders.Where(o => SymbolExtensions.IsSameAs(viewModel.Symbol, o.Symbol)
				&& o.Account.Equals(position.Account)
				&& o.Side != position.Side
				&& (o.Side == Side.Buy ? o.GetExecutionPrice() < position.OpenPrice : o.GetExecutionPrice() > position.OpenPrice)).ToList();

		if (!buyOrders.Any() && !sellOrders.Any())
		{
			return false;
		}

		// Comparing against double.Epsilon makes this effectively exact equality: a remaining
		// quantity of 2 against a position of 2 disables the button, while 1.5 against 2 does not.
		if (buyOrders.Count == 1
			&& !sellOrders.Any()
			&& Math.Abs(buyOrders.First().RemainingQuantity - position.Quantity) < double.Epsilon)
		{
			return false;
		}

		if (!buyOrders.Any()
			&& sellOrders.Count == 1
			&& Math.Abs(sellOrders.First().RemainingQuantity - position.Quantity) < double.Epsilon)
		{
			return false;
		}

		// One order on each side blocks the button only when both share the same non-empty GroupId
		// and each covers the full position quantity.
		if (buyOrders.Count == 1
			&& sellOrders.Count == 1
			&& !string.IsNullOrEmpty(buyOrders.First().GroupId)
			&& !string.IsNullOrEmpty(sellOrders.First().GroupId)
			&& buyOrders.First().GroupId == sellOrders.First().GroupId
			&& Math.Abs(buyOrders.First().RemainingQuantity - position.Quantity) < double.Epsilon
			&& Math.Abs(sellOrders.First().RemainingQuantity - position.Quantity) < double.Epsilon)
		{
			return false;
		}

		return true;
	}
}

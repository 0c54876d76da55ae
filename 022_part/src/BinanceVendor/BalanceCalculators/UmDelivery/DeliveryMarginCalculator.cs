using BinanceAPI.Models.MarketData;
using TradingPlatform.BusinessLayer;
using 낙;

namespace BinanceVendor.BalanceCalculators.UmDelivery;

/// <summary>
/// Вычисляет незадействованную маржу для инструментов USD-маржинируемых фьючерсов.
/// </summary>
internal class DeliveryMarginCalculator : IBinanceCalculationService
{
	/// <summary>
	/// Расчитывает PnL для инструмента.
	/// </summary>
	public double Calculate(Side side, double side4, double qty, double orderPrice, double markPrice)
	{
		// Quantity is not used here. The price difference is scaled by side4 alone.
		return (side == Side.Buy ? markPrice - orderPrice : orderPrice - markPrice) * side4;
	}

	/// <summary>
	/// Возвращает базовый актив для заданного инструмента.
	/// </summary>
	public string GetSymbolName(BinanceSymbol symbol) => a.co.낒넍();

	/// <summary>
	/// Вычисляет сумму с блокировкой.
	/// </summary>
	public double Calculate(double qty, double cs, double oprice, int leverage) =>
		Math.Abs(qty * oprice / leverage);

	/// <summary>
	/// Рассчитывает неиспользованную маржу для USD-маржинируемых фьючерсов.
	/// </summary>
	/// <param name="context">Контекст для выбранного инструмента.</param>
	public double Calculate(OrderMarginRequest context)
	{
		// https://academy.binance.com/en/articles/what-is-an-initial-margin-requirement-and-how-is-it-calculated
		// https://academy.binance.com/en/articles/what-is-an-unrealized-profit-and-loss-and-how-is-it-calculated
		// Notional Value= Contract Price × Quantity
		// Initial Margin = Notional Value/Leverage = OP * Qty / Leverage
		// Unrealized PnL = Side * Qty * (Mark Price - Entry Price)
		// for Long: Side = 1; for Short: Side = -1;

		var value = context.OrderPrice * context.Quantity / context.Leverage;
		var side = context.Side == Side.Buy ? +1 : -1;
		// Only a loss raises the requirement. A buy with mark 45 and order 50 at quantity 2 adds
		// 2*5 = 10, and a gain adds nothing.
		var pnl = context.Quantity * Math.Abs(Math.Min(0, side * (context.MarkPrice - context.OrderPrice)));
		return value + pnl;
	}
}

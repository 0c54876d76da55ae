using BinanceAPI.Models;
using BinanceAPI.Models.MarketData;
using TradingPlatform.BusinessLayer;

namespace 낙;

/// <summary>
/// Вычисляет неиспользуемую маржу для инструмента COIN-маржинируемого фьючерса.
/// </summary>
internal class CoinMarginedMarginCalculator : IBinanceCalculationService
{
	private readonly VendorContext _context;

	/// <inheritdoc />
	public CoinMarginedMarginCalculator(VendorContext context) =>
		this._context = context;

	/// <summary>
	/// Рассчитывает PnL для инструмента.
	/// </summary>
	public double Calculate(Side side, double side4, double quantity, double markPrice, double orderPrice)
	{
		// Side = Buy ? +1 : -1
		return (side == Side.Buy ? +1 : -1) * side4 * quantity * (1 / markPrice - 1 / orderPrice);
	}

	/// <summary>
	/// Возвращает базовый актив для заданного инструмента.
	/// </summary>
	public string GetSymbolName(BinanceSymbol symbol) => symbol.BaseAsset;

	/// <summary>
	/// Рассчитывает сумму в базовом активе, которая будет блокирована.
	/// </summary>
	public double Calculate(double qty, double cs, double orderPrice, int leverage) =>
		Math.Abs(qty * cs / leverage / orderPrice);

	/// <summary>
	/// Вычисляет неиспользуемую маржу для COIN-маржинируемого фьючерса.
	/// </summary>
	public double Calculate(OrderMarginRequest context)
	{
		BinanceSymbol symbol;
		// An unknown symbol yields NaN instead of throwing.
		if (!this._context.Cache.Symbols.TryGetValue(context.SymbolId, out symbol!))
		{
			return double.NaN; // Should never happen.
		}

		// https://academy.binance.com/en/articles/what-is-an-initial-margin-requirement-and-how-is-it-calculated
		// https://academy.binance.com/en/articles/what-is-an-unrealized-profit-and-loss-and-how-is-it-calculated
		// Notional Value = Contract Size × Quantity / Contract Price
		// Initial Margin = Notional Value/Leverage = CS * Qty / OP / Leverage
		// Unrealized PnL = Side * Qty * CS * (1/Entry Price - 1/Mark Price)
		// for Long: Side = 1; for Short: Side = -1;

		var initialMargin = context.Quantity * symbol.ContractSize / context.OrderPrice / context.Leverage;
		// The sign is reversed against the usual long convention because the term below is
		// markValue minus orderValue in coin units.
		var side = context.Side == Side.Buy ? -1 : +1;
		// Only a loss is added, as a positive amount. A profit is clamped to zero, so it never
		// lowers the required margin.
		var unrealizedPnL = Math.Abs(Math.Min(0, side * (context.Quantity * symbol.ContractSize / context.MarkPrice - context.Quantity * symbol.ContractSize / context.OrderPrice)));
		return initialMargin + unrealizedPnL;
	}
}

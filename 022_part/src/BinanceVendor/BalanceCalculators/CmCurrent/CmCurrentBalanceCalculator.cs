/*
 * Adjusts the futures balance calculator: available funds come from the cached account's total
 * available balance, and leverage falls back to 1 except for one symbol name.
 */
using 낙;

namespace BinanceVendor.BalanceCalculators.CmCurrent;

internal class CmCurrentBalanceCalculator : FuturesBalanceCalculator
{
	private readonly string _symbolName;

	/// <inheritdoc />
	public CmCurrentBalanceCalculator(VendorContext context, string symbolName) : base(context) =>
		this._symbolName = symbolName;

	/// <inheritdoc />
	protected override double? GetAvailableForOrder() =>
		(double)this._context.Cache.AccountInfo.TotalAvailableBalance!;

	/// <inheritdoc />
	protected override int? GetLeverage()
	{
		return this._symbolName == a.co.냶냌() ? base.GetLeverage() : 1;
	}
}

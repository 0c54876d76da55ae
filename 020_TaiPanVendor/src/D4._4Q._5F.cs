using TPRAccess;
using TradingPlatform.BusinessLayer;

namespace TaiPanVendor;

/// <summary>
/// This class combines the TPROptionsMatrixElement with a TPRSymbol
/// </summary>
class TaiPanOptionsMatrixElementItem
{
	/// <summary>
	/// Pairs one options matrix element with its symbol; both references are fixed once
	/// constructed.
	/// </summary>
	public readonly TPRSymbol Symbol;
	public readonly TPROptionsMatrixElement Element;

	public TaiPanOptionsMatrixElementItem(TPRSymbol symbol, TPROptionsMatrixElement element)
	{
		this.Symbol = symbol;
		this.Element = element;
	}
}

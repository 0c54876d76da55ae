using TPRAccess;
using TradingPlatform.BusinessLayer;

namespace TaiPanVendor;

/// <summary>
/// This class contains TPRSymbol and a convenient List of TPROptionsMatrixEntries
/// </summary>
class TaiPanOptionsMatrixItem
{
	/// <summary>
	/// The entry list starts empty and is filled by the owner; the list reference itself never
	/// changes.
	/// </summary>
	public readonly TPRSymbol Symbol;
	public readonly System.Collections.Generic.List<TPROptionsMatrixEntry> Entries;

	public TaiPanOptionsMatrixItem(TPRSymbol symbol)
  {
		this.Symbol = symbol;
		this.Entries = new System.Collections.Generic.List<TPROptionsMatrixEntry>();
	}
}

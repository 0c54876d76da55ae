/*
 * Selector whose Select key is fixed at construction to StringTable.SymbolSelectorKey().
 */
namespace DxFeedVendor.Entities
{
	internal class SymbolSelector : Selector
	{
		public SymbolSelector()
		{
			base.Select = StringTable.SymbolSelectorKey();
		}
	}
}

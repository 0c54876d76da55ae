/*
 * Selector whose Select key is fixed at construction to StringTable.TypeSelectorKey().
 */
namespace DxFeedVendor.Entities
{
	internal class TypeSelector : Selector
	{
		public TypeSelector()
		{
			base.Select = StringTable.TypeSelectorKey();
		}
	}
}

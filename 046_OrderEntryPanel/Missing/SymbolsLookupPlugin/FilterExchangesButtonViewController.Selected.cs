using System.Collections.Generic;
using System.Linq;

namespace SymbolsLookupPlugin.ViewControllers
{
	/// <summary>The exchange names the symbol lookup filters by (absent from the repository; written as the symbol
	/// types filter's SelectedSymbolTypes is): the ticked allowed and enabled names, or all of them where none is ticked.</summary>
	public partial class FilterExchangesButtonViewController
	{
		public IList<string> SelectedExchanges =>
			IsFilterApplied
				? SelectedExchangesDict.Where(x => x.Value.Allowed && x.Value.Enabled && x.Value.Selected).Select(x => x.Key).ToList()
				: SelectedExchangesDict.Where(x => x.Value.Allowed && x.Value.Enabled).Select(x => x.Key).ToList();
	}
}

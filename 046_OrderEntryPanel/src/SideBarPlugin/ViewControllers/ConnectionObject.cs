using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace SideBarPlugin.ViewControllers
{
	/// <summary>
	/// Data service object, needed for search data providers, kind of decorator for IConnection to provide additional info
	/// </summary>
	class ConnectionObject
	{
		/// <summary>
		/// Connection service name
		/// </summary>
		public string Name { get; set; }
		/// <summary>
		/// Delegate to search method of connection
		/// </summary>
		public Func<string, IList<Symbol>> SearchSymbols { get; set; }
	}
}

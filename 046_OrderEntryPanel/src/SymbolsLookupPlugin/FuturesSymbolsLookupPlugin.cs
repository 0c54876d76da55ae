/*
 * Builds the tree for a futures-only lookup popup and reports the chosen futures root to the
 * caller instead of a symbol list. PopulateSymbols puts every symbol that has an exchange under an
 * exchange node and a Futures type node. It then groups Futures and CryptoFutures symbols that
 * carry a Root under one FuturesUnderlierNode per root. Populate stores a three-string callback
 * from the "CALLBACK" parameter, and AplySymbolSelection passes the first selected underlier
 * node's root, exchange id and connection id to it before closing the window.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.GDI.Tree;

namespace SymbolsLookupPlugin
{
	public class FuturesSymbolsLookupPlugin : SymbolsLookupPlugin
	{
		private Action<string, string, string> CallbackSelectedFutures { get; set; }

		/// <summary>
		/// Unlike the base plugin's single cached window, this one opens as an uncached popup at
		/// the mouse position.
		/// </summary>
		public static PluginInfo GetInfo()
		{
			return new PluginInfo
			{
				Name = nameof(FuturesSymbolsLookupPlugin),
				Title = loc.key("Symbol lookup"),
				FolderName = nameof(SymbolsLookupPlugin),
				HelpURL = "https://help.tradeapp.example/getting-started/instruments-lookup",
				WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
				{
					AllowsTransparency = true,
					WindowBehavior = NativeWindowBehavior.Popup,
					CachingBehavior = CachingBehavior.DoNotCache,
					WindowDefaultPositionType = NativeWindowDefaultPositionType.MouseCoordinates,
					ShowInTaskbar = false,
					HeaderVisible = false,
				},
			};
		}

		/// <summary>
		/// The addExcahngeNode and addSymbolTypeNode flags are not read here. Exchange and Futures
		/// type nodes are always added, and the Futures node is created before the type check, so
		/// it also appears under an exchange whose symbols are all skipped.
		/// </summary>
		protected override void PopulateSymbols(IHaveNodes parentNode, IEnumerable<Symbol> symbols, bool addExcahngeNode, bool addSymbolTypeNode, bool isSearch)
		{
			foreach (var symbol in symbols)
			{
				var exchangeTreeNode = GetOrAddExchangeNode(symbol, parentNode);
				if (exchangeTreeNode == null)
				{
					continue;
				}

				var futuresTypeTreeNode = GetOrAddSymbolTypeNode(SymbolType.Futures, exchangeTreeNode);
				if (symbol.SymbolType != SymbolType.Futures && symbol.SymbolType != SymbolType.CryptoFutures)
				{
					continue;
				}

				if (string.IsNullOrEmpty(symbol.Root))
				{
					continue;
				}

				// Underlier nodes are tagged with Root, so two contracts that share the root "ES"
				// end up under the same node, each added with AddChildSymbol.
				var futuresUnderlierNode = futuresTypeTreeNode.Nodes.FindByTagValue(symbol.Root);
				if (futuresUnderlierNode == null)
				{
					futuresUnderlierNode = new FuturesUnderlierNode(symbol.Root, symbol.Exchange.Id, symbol.ConnectionId, isSearch);
					futuresTypeTreeNode.Nodes.Add(futuresUnderlierNode);
				}
				((FuturesUnderlierNode)futuresUnderlierNode).AddChildSymbol(symbol);
			}

			// Sorts only the direct children of parentNode, not the exchange or type levels below
			// them.
			TreeRecurciveSort(parentNode, false);
		}

		public override void Populate(PluginParameters args = null)
		{
			// base.Populate reads "CALLBACK" with an as cast to Action<IList<Symbol>>, which
			// yields null for a three-string delegate, so only the callback stored below is ever
			// invoked.
			base.Populate(args);

			if (args != null)
			{
				CallbackSelectedFutures = args.GetParam("CALLBACK") as Action<string, string, string>;
			}
		}

		protected override bool AplySymbolSelection(IEnumerable<TreeNode> nodes)
		{
			// Only the first node is examined. Any other node type returns false, so an Enter key
			// press stays unhandled. The string constructor is the only place that sets root,
			// exchangeId and connectionId, so a node built from a Symbol passes nulls.
			if (nodes.FirstOrDefault() is not FuturesUnderlierNode underlierNode)
			{
				return false;
			}

			CallbackSelectedFutures?.Invoke(underlierNode.root, underlierNode.exchangeId, underlierNode.connectionId);
			Window.Close(default);
			return true;
		}
	}
}

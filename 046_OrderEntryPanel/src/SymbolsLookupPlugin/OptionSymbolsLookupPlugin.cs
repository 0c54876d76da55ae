/*
 * Builds the tree for an option-oriented lookup popup from symbols that may have options. Symbols
 * whose AvailableOptions is None are dropped. Futures with a Root are grouped under root nodes in
 * their own type node, and other symbols are listed under their type node or group node. When a
 * symbol has futures available and the Futures type is selected, it is also added as a
 * FuturesUnderlierNode under the Futures type, holding its matching futures. Each underlier node
 * created here is collected, populated once after the loop, and only the top level is then sorted.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.GDI.Tree;

namespace SymbolsLookupPlugin
{
	public class OptionSymbolsLookupPlugin : SymbolsLookupPlugin
	{
		/// <summary>
		/// Same popup window settings as the futures lookup: not cached, opened at the mouse
		/// position, no header.
		/// </summary>
		public static PluginInfo GetInfo()
		{
			return new PluginInfo
			{
				Name = nameof(OptionSymbolsLookupPlugin),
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
		/// The addExcahngeNode and addSymbolTypeNode flags are not read; exchange and type nodes
		/// are always created.
		/// </summary>
		protected override void PopulateSymbols(IHaveNodes parentNode, IEnumerable<Symbol> symbols, bool addExcahngeNode, bool addSymbolTypeNode, bool isSearch)
		{
			var underliersNodeList = new List<UnderlierNode>();

			foreach (var symbol in symbols)
			{
				if (symbol.AvailableOptions == AvailableDerivatives.None)
				{
					continue;
				}

				var exchangeTreeNode = GetOrAddExchangeNode(symbol, parentNode);
				if (exchangeTreeNode != null)
				{
					// For Futures and CryptoFutures the type node is that of the symbol's own
					// SymbolType, so the two kinds stay under separate type nodes.
					var symbolServerGroup = GetOrAddSymbolTypeNode(symbol.SymbolType, exchangeTreeNode);
					if (symbol.SymbolType == SymbolType.Futures || symbol.SymbolType == SymbolType.CryptoFutures)
					{
						if (!string.IsNullOrEmpty(symbol.Root))
						{
							var futuresUnderlierNode = symbolServerGroup.Nodes.FindByTagValue(symbol.Root);
							if (futuresUnderlierNode == null)
							{
								futuresUnderlierNode = new FuturesUnderlierNode(symbol.Root, symbol.Exchange.Id, symbol.ConnectionId, isSearch);
								symbolServerGroup.Nodes.Add(futuresUnderlierNode);
								// A node is added to the list only when it is created, while
								// AddChildSymbol runs for every matching symbol, so each node is
								// populated once with all of its contracts.
								underliersNodeList.Add((UnderlierNode)futuresUnderlierNode);
							}
							((FuturesUnderlierNode)futuresUnderlierNode).AddChildSymbol(symbol);
						}
					}
					else
					{
						var symbolNode = new SymbolTreeNode(symbol);
						var parentGroup = (TreeNode)symbolServerGroup;
						if (symbol.Group != null)
						{
							// Group nodes are tagged with the group id and carry the group's
							// SortIndex. They are created for the first symbol of a group and
							// reused for the rest.
							var group = symbolServerGroup.Nodes.FindByTagValue(symbol.Group.Id);
							if (group == null)
							{
								group = new TreeNode(symbol.Group.GroupName)
								{
									Tag = symbol.Group.Id,
									SortIndex = symbol.Group.SortIndex,
								};
								symbolServerGroup.Nodes.Add(group);
							}
							parentGroup = group;
						}

						parentGroup.Nodes.Add(symbolNode);

						if (symbol.AvailableFutures is AvailableDerivatives.Future or AvailableDerivatives.Both)
						{
							// The underlier entry under Futures is added only when Futures is
							// among the selected symbol types, even if the symbol reports Future
							// or Both.
							if (symbolTypeSelectorViewController.SelectedSymbolTypes.Contains(SymbolType.Futures))
							{
								var futuresTypeTreeNode = GetOrAddSymbolTypeNode(SymbolType.Futures, exchangeTreeNode);
								// The node is keyed by the symbol Id. Its children are the
								// Futures-type symbols on the same connection whose Underlier.Id
								// equals that Id. They are gathered from the whole input, and only
								// when the node is first created.
								var futuresUnderlierNode = futuresTypeTreeNode.Nodes.FindByTagValue(symbol.Id);
								if (futuresUnderlierNode == null)
								{
									futuresUnderlierNode = new FuturesUnderlierNode(symbol, isSearch);
									futuresTypeTreeNode.Nodes.Add(futuresUnderlierNode);

									var underlier = (UnderlierNode)futuresUnderlierNode;
									foreach (var futures in symbols.Where(s => s.ConnectionId == symbol.ConnectionId && s.Underlier != null && s.Underlier.Id == symbol.Id && s.SymbolType == SymbolType.Futures))
									{
										underlier.AddChildSymbol(futures);
									}
									underliersNodeList.Add(underlier);
								}
							}
						}
					}
				}
			}

			foreach (var underlier in underliersNodeList)
			{
				// For FuturesUnderlierNode this adds the collected contracts and, outside search,
				// the loading child that enables the lazy fetch.
				underlier.Populate();
			}

			// No recursion: only parentNode's direct children are reordered.
			TreeRecurciveSort(parentNode);
		}
	}
}

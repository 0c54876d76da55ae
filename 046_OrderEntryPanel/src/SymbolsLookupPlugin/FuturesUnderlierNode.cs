/*
 * Tree node for one futures underlier or root that lists its contracts and gathers calendar
 * spreads into a collapsed subgroup. Populate shows the symbols that the plugin collected through
 * AddChildSymbol. Outside search results Populate also adds a loading child, and on the first
 * expand that child makes the plugin call OnNodeExpanded, which fetches the full contract list
 * from Core and replaces the children. The two constructors differ in the key they use: one uses
 * the underlier symbol (the base class tags the node with its Id), the other uses a root string as
 * Tag and Text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.GDI.Tree;

namespace SymbolsLookupPlugin
{
	internal class FuturesUnderlierNode : UnderlierNode
	{
		internal readonly string root;
		internal readonly string connectionId;
		internal readonly string exchangeId;
		private readonly bool isSearch;

		public FuturesUnderlierNode(Symbol underlier, bool isSearch) : base(underlier)
		{
			this.isSearch = isSearch;
			// Nodes shown in search results start expanded; nodes built while browsing start
			// collapsed.
			Collapsed = !this.isSearch;
		}

		public FuturesUnderlierNode(string root, string exchangeId, string connectionId, bool isSearch) : base(null)
		{
			this.root = root;
			this.exchangeId = exchangeId;
			this.connectionId = connectionId;
			this.isSearch = isSearch;

			// The root string is the Tag that FindByTagValue(symbol.Root) looks up when later
			// contracts with the same root are grouped.
			Tag = this.root;
			Text = this.root;
			ToolTipText = this.root;

			Collapsed = !this.isSearch;
		}

		public override void Populate()
		{
			// This replaces the base Populate without calling it, so only FillSymbolsToChildNodes
			// builds the initial children.
			FillSymbolsToChildNodes(existsSymbols);

			// In search mode no loading child is added, so expanding never triggers a fetch and
			// the node keeps the contracts it was given.
			if (!isSearch)
			{
				Nodes.Add(SymbolsLookupPlugin.CreateLoadingNode());
			}
		}

		public async override void OnNodeExpanded()
		{
			if (isSearch)
			{
				return;
			}

			var futureContracts = new List<Symbol>();

			await Task.Factory.StartNew(() =>
			{
				try
				{
					// A node built from a symbol fetches by that underlier, and a root-based node
					// fetches by root, exchange id and connection id. A failure is logged and
					// leaves the list empty, so after Nodes.Clear the node has no children.
					var futuresContracts = Underlier != null ? Core.Instance.GetFutureContracts(Underlier) : Core.Instance.GetFutureContracts(root, exchangeId, connectionId);
					if (futuresContracts != null)
					{
						futureContracts.AddRange(futuresContracts);
					}
				}
				catch (Exception ex)
				{
					Core.Instance.Loggers.Log(ex);
				}
			});

			Drawable.SuspendDrawing = true;

			// Clearing also removes the loading child, so later expansions do not fetch again.
			Nodes.Clear();
			FillSymbolsToChildNodes(futureContracts);

			Drawable.SuspendDrawing = false;
			Drawable.RedrawBuffer();
		}

		private void FillSymbolsToChildNodes(List<Symbol> futureContracts)
		{
			var spreadsChildNodes = new List<TreeNode>();

			foreach (var futures in futureContracts)
			{
				if (SkipContract(futures))
				{
					continue;
				}

				var symbolNode = CreateChildNode(futures);
				if (futures.FutureContractType == FutureContractType.Spread)
				{
					spreadsChildNodes.Add(symbolNode);
					continue;
				}

				Nodes.Add(symbolNode);
			}

			// The sort runs before the spread group is inserted at index 0, so the group stays
			// first. For example, three outright contracts and two spreads give [Calendar spreads
			// (2 children), then the three outrights in sorted order].
			Nodes.Sort();

			if (spreadsChildNodes.Any())
			{
				// add spreads
				var spreadsGroupNode = new TreeNode(loc.key("Calendar spreads"))
				{
					Collapsed = true,
				};
				spreadsGroupNode.Nodes.AddRange(spreadsChildNodes);
				Nodes.Insert(0, spreadsGroupNode);
			}
		}

		/// <summary>
		/// Overridable filter hook. The default keeps every contract.
		/// </summary>
		protected virtual bool SkipContract(Symbol futuresContract)
		{
			return false;
		}

		/// <summary>
		/// Overridable factory for contract child nodes. The default builds a SymbolTreeNode, whose
		/// Symbol Tag is what selection reads.
		/// </summary>
		protected virtual TreeNode CreateChildNode(Symbol futures)
		{
			return new SymbolTreeNode(futures);
		}
	}
}

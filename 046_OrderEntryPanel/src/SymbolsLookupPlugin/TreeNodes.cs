/*
 * Node types used by the lookup tree, and their sort order. UnderlierNode collects child symbols
 * through AddChildSymbol, turns them into SymbolTreeNodes with a trailing loading child in
 * Populate, and leaves fetching to each subclass's OnNodeExpanded. SymbolTreeNode is a leaf whose
 * Tag is its Symbol, which selection code reads. ExchangeTreeNode is tagged with its exchange id.
 * The CompareTo overrides decide the order used whenever a node list is sorted.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.GDI.Tree;

namespace SymbolsLookupPlugin
{
	internal abstract class UnderlierNode : TreeNode, IExpandActionNode
	{
		protected readonly List<Symbol> existsSymbols;

		public Symbol Underlier { get; private set; }

		/// <summary>
		/// With a null underlier the base text is null and no Tag is set; the root-based subclass
		/// constructors fill both. Otherwise the Tag is the underlier Id, which
		/// FindByTagValue(symbol.Id) matches.
		/// </summary>
		protected UnderlierNode(Symbol underlier) : base(underlier?.Name)
		{
			this.Underlier = underlier;
			this.existsSymbols = [];

			if (this.Underlier != null)
			{
				base.Tag = this.Underlier.Id;
				base.ToolTipText = this.Underlier.Name + " (" + this.Underlier.Description + ")";
			}

			this.Collapsed = true;
		}

		public void AddChildSymbol(Symbol symbol)
		{
			this.existsSymbols.Add(symbol);
		}

		public abstract void OnNodeExpanded();

		/// <summary>
		/// Nodes is not cleared, so each call appends another set of children and another loading
		/// child. It is meant to be called once, after all AddChildSymbol calls.
		/// </summary>
		public virtual void Populate()
		{
			foreach (var symbol in existsSymbols)
			{
				var node = new SymbolTreeNode(symbol);
				base.Nodes.Add(node);
			}

			base.Nodes.Add(SymbolsLookupPlugin.CreateLoadingNode());
		}

		/// <summary>
		/// A node that is not an underlier sorts as -1. When either side has no Underlier, as with
		/// root-based nodes, the base comparison decides; otherwise the underlier symbols are
		/// compared.
		/// </summary>
		public override int CompareTo(object obj)
		{
			if (!(obj is UnderlierNode))
			{
				return -1;
			}

			if (this.Underlier == null)
			{
				return base.CompareTo(obj);
			}

			var second = (UnderlierNode)obj;
			if (second.Underlier == null)
			{
				return base.CompareTo(obj);
			}

			return SymbolTreeNode.CompareSymbols(this.Underlier, second.Underlier);
		}
	}

	internal class SymbolTreeNode : TreeNode
	{
		public SymbolTreeNode(Symbol symbol) : base(symbol.Name)
		{
			this.Tag = symbol;
			this.SymbolDescription = symbol.Description;
			this.DrawSymbolsDescription = true;
			base.ToolTipText = symbol.Name + " (" + symbol.Description + ")";
		}

		public override int CompareTo(object obj)
		{
			// When either side is not a symbol node, the base comparison is used.
			Symbol symbol = this.Tag as Symbol;
			Symbol symbol2 = (obj as SymbolTreeNode)?.Tag as Symbol;

			if (symbol == null)
			{
				return base.CompareTo(obj);
			}
			if (symbol2 == null)
			{
				return base.CompareTo(obj);
			}

			return CompareSymbols(symbol, symbol2);
		}

		/// <summary>
		/// Orders symbols by SymbolType first. Futures are then ordered by underlier, root,
		/// continuous contract before others, and expiration; Options by underlier name,
		/// expiration, strike and option type. Any remaining tie goes to Name. For example, two
		/// Futures with the same root, one Continuous, put the continuous one first (-1); if both
		/// are of the same contract type, expiration decides.
		/// </summary>
		internal static int CompareSymbols(Symbol symbol, Symbol symbol2)
		{
			var num = symbol.SymbolType.CompareTo(symbol2.SymbolType);
			if (num == 0)
			{
				switch (symbol.SymbolType)
				{
				case SymbolType.Futures:
					if (num == 0)
					{
						if (symbol.Underlier != null && symbol2.Underlier != null)
						{
							num = symbol.Underlier.CompareTo(symbol2.Underlier);
						}
					}

					if (num == 0 && !string.IsNullOrEmpty(symbol.Root) && !string.IsNullOrEmpty(symbol2.Root))
					{
						num = symbol.Root.CompareTo(symbol2.Root);
					}

					if (num == 0)
					{
						// Both sides having the same contract type, including both Continuous,
						// counts as a tie here.
						if (symbol.FutureContractType == symbol2.FutureContractType)
						{
							num = 0;
						}
						else if (symbol.FutureContractType == FutureContractType.Continuous)
						{
							num = -1;
						}
						else if (symbol2.FutureContractType == FutureContractType.Continuous)
						{
							num = 1;
						}
					}

					if (num == 0)
					{
						num = symbol.ExpirationDate.CompareTo(symbol2.ExpirationDate);
					}

					break;
				case SymbolType.Option:
					if (num == 0)
					{
						if (symbol.Underlier != null && symbol2.Underlier != null)
						{
							num = symbol.Underlier.Name.CompareTo(symbol2.Underlier.Name);
						}
					}

					if (num == 0)
					{
						num = symbol.ExpirationDate.CompareTo(symbol2.ExpirationDate);
					}

					if (num == 0)
					{
						num = symbol.StrikePrice.CompareTo(symbol2.StrikePrice);
					}

					if (num == 0)
					{
						num = symbol.OptionType.CompareTo(symbol2.OptionType);
					}

					break;
				}

				if (num == 0)
				{
					num = symbol.Name.CompareTo(symbol2.Name);
				}
			}
			return num;
		}
	}

	internal class ExchangeTreeNode : TreeNode
	{
		public Exchange Exchange { get; private set; }

		public ExchangeTreeNode(Exchange exchange) : base(null)
		{
			this.Exchange = exchange;
			base.Text = this.Exchange.ExchangeName;
			base.Tag = this.Exchange.Id;
		}

		/// <summary>
		/// obj is expected to be an ExchangeTreeNode. For any other node the as cast gives null and
		/// the Exchange access throws, which TreeRecurciveSort catches and logs.
		/// </summary>
		public override int CompareTo(object obj)
		{
			return Exchange.CompareTo((obj as ExchangeTreeNode).Exchange);
		}
	}
}

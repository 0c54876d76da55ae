/*
 * Tree node for one option series. It loads the strike symbols from Core on its first expand and
 * orders itself among sibling series by exchange and then by expiration date. The loading child
 * that lets the plugin's expand handler reach OnNodeExpanded is added by OptionsUnderlierNode when
 * it creates the series node.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.GDI.Tree;

namespace SymbolsLookupPlugin
{
	internal class OptionSerieNode : TreeNode, IExpandActionNode
	{
		private readonly OptionSerie optionSerie;

		public OptionSerieNode(OptionSerie optionSerie) : base(optionSerie.VisualName)
		{
			this.optionSerie = optionSerie;
			Collapsed = true;
		}

		public async void OnNodeExpanded()
		{
			var strikesSymbols = new List<Symbol>();

			// The fetch runs on a background task. An exception is logged and leaves the list
			// empty, so the series ends up with no children after Nodes.Clear.
			await Task.Factory.StartNew(() =>
			{
				try
				{
					var strikes = Core.Instance.GetStrikes(optionSerie);
					if (strikes != null)
					{
						strikesSymbols.AddRange(strikes);
					}
				}
				catch (Exception exception)
				{
					Core.Instance.Loggers.Log(exception);
				}
			});
			Drawable.SuspendDrawing = true;

			Nodes.Clear();
			foreach (var symbol in strikesSymbols)
			{
				// Strikes are plain TreeNodes with the Symbol as Tag, so GetSelectedSymbol still
				// finds them, but they sort with the base TreeNode comparison rather than
				// SymbolTreeNode's.
				var treeNode = new TreeNode(symbol.Name);
				treeNode.Tag = symbol;
				Nodes.Add(treeNode);
			}

			Nodes.Sort();

			Drawable.SuspendDrawing = false;
			Drawable.RedrawBuffer();
		}

		public override int CompareTo(object obj)
		{
			var optionSerieNode = obj as OptionSerieNode;

			// A node that is not a series sorts as -1. Exchanges are compared only when this
			// series has one; if they are equal, expiration date decides, then the base
			// comparison.
			if (optionSerieNode == null)
			{
				return -1;
			}

			if (this.optionSerie.Exchange != null)
			{
				var num = this.optionSerie.Exchange.CompareTo(optionSerieNode.optionSerie.Exchange);
				if (num != 0)
				{
					return num;
				}
			}

			var num2 = this.optionSerie.ExpirationDate.CompareTo(optionSerieNode.optionSerie.ExpirationDate);
			if (num2 != 0)
			{
				return num2;
			}

			return base.CompareTo(obj);
		}
	}
}

/*
 * Options underlier node that shows the symbol's description. On expand it fetches the option
 * series for its underlier from Core in the background and replaces all children, including those
 * added by Populate, with one collapsed OptionSerieNode per series. Each series node gets a
 * loading child so that its strikes load on its own expand. A fetch failure is logged and leaves
 * no children.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;

namespace SymbolsLookupPlugin
{
	internal class OptionsUnderlierNode : UnderlierNode
	{
		public OptionsUnderlierNode(Symbol underlier) : base(underlier)
		{
			this.SymbolDescription = underlier.Description;
			this.DrawSymbolsDescription = true;
		}

		public async override void OnNodeExpanded()
		{
			var optionSeries = new List<OptionSerie>();

			await Task.Factory.StartNew(() =>
			{
				try
				{
					var serieses = Core.Instance.GetOptionSeries(Underlier);
					if (serieses != null)
					{
						optionSeries.AddRange(serieses);
					}
				}
				catch (Exception exception)
				{
					Core.Instance.Loggers.Log(exception);
				}
			});
			Drawable.SuspendDrawing = true;

			Nodes.Clear();
			foreach (var optionSerie in optionSeries)
			{
				var optionSerieNode = new OptionSerieNode(optionSerie);
				optionSerieNode.Nodes.Add(SymbolsLookupPlugin.CreateLoadingNode());
				Nodes.Add(optionSerieNode);
			}
			Nodes.Sort();

			Drawable.SuspendDrawing = false;
			Drawable.RedrawBuffer();
		}
	}
}

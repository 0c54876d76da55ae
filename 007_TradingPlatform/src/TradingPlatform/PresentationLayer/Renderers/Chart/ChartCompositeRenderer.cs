/*
 * Renderer that groups child renderers and acts through them. Drawing runs every child in list
 * order, while the autoscale flag and the value range come from the first child only, falling back
 * to the base behavior when the list is empty.
 */
using System.Collections.Generic;
using System.Drawing;

using TradingPlatform.PresentationLayer.Plugins;
using static TradingPlatform.PresentationLayer.Renderers.Chart.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	public class ChartCompositeRenderer : ChartDockableRenderer
	{
		private List<ChartBaseRenderer> rendererList;

		public ChartCompositeRenderer()
		{
			this.rendererList = new List<ChartBaseRenderer>();
		}
		public List<ChartBaseRenderer> Renderers
		{
			get
			{
				return this.rendererList;
			}
		}

		/// <summary>
		/// An invisible composite hides all its children whatever their own Visible flags.
		/// </summary>
		public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
		{
			if (!Visible)
				return;

			foreach (var r in rendererList)
				r.Draw(gr, window, windowsContainer, advParams);
		}

		/// <summary>
		/// The setter stores the composite's own flag, which the getter reads only while the list
		/// is empty.
		/// </summary>
		public override bool UseInAutoScale
		{
			get
			{
				if (rendererList.Count > 0)
					return rendererList[0].UseInAutoScale;

				return base.UseInAutoScale;
			}
			set
			{
				base.UseInAutoScale = value;
			}
		}

		public override bool FindMinMax(out double min, out double max, ChartWindow window)
		{
			if (rendererList.Count > 0)
				return rendererList[0].FindMinMax(out min, out max, window);

			return base.FindMinMax(out min, out max, window);
		}
	}
}

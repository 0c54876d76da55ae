/*
 * Holds the building blocks for drawing indicators on a chart: a point paired with a color, a
 * settings object whose auto-scale flag defaults to on, and a renderer that owns a list of
 * indicator renderers. That renderer draws each indicator in the right background or foreground
 * pass and merges their value ranges for auto-scaling. It remembers the last window it drew, and
 * its auto-scale flag reads and writes that window's settings.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	public class ChartIndicatorRendererPoint
	{
		private readonly System.Drawing.PointF point;
		private readonly System.Drawing.Color color;

		public System.Drawing.PointF Point
		{
			get
			{
				return this.point;
			}
		}

		public System.Drawing.Color Color
		{
			get
			{
				return this.color;
			}
		}

		public ChartIndicatorRendererPoint(System.Drawing.PointF point,
			System.Drawing.Color color)
		{
			this.point = point;
			this.color = color;
		}
	}

	public class ChartIndicatorRendererSettings
	{
		public bool UseInAutoScale
		{
			get
			{
				return this.useInAutoScale;
			}
			set
			{
				this.useInAutoScale = value;
			}
		}

		/// <summary>
		/// Starts as true, so indicators take part in auto-scaling until told otherwise.
		/// </summary>
		private bool useInAutoScale = true;
	}

	public class ChartIndicatorStorageRenderer : ChartBaseRenderer
	{
		private Chart chart;

		private bool mainWindow;
		private ChartWindow currentWindow;

		public override bool UseInAutoScale
		{
			get
			{
				bool result;
				// Before the first Draw there is no window yet, so the getter reports false and
				// the setter does nothing.
				if (this.currentWindow == null)
				{
					result = false;
				}
				else
				{
					result = this.currentWindow.indicatorRendererSettings.UseInAutoScale;
				}
				return result;
			}
			set
			{
				if (this.currentWindow != null)
				{
					this.currentWindow.indicatorRendererSettings.UseInAutoScale = value;
				}
			}
		}

		public System.Collections.Generic.List<ChartIndicatorRenderer> Indicators = new System.Collections.Generic.List<ChartIndicatorRenderer>();

		public ChartIndicatorStorageRenderer(Chart chart,
			bool mainWindow = false)
		{
			this.chart = chart;
			this.mainWindow = mainWindow;
		}

		public override void Draw(System.Drawing.Graphics gr,
			ChartWindow window,
			ChartWindowsContainerBase windowsContainer,
			object advParams = null)
		{
			if (window != this.currentWindow)
			{
				this.currentWindow = window;
			}
			// The Tag lookup below needs advParams to be a ChartRendererDrawingAdvancedParams.
			TradingPlatform.PresentationLayer.Renderers.Chart.ChartRendererDrawingAdvancedParams drawingParams = (TradingPlatform.PresentationLayer.Renderers.Chart.ChartRendererDrawingAdvancedParams)advParams;
			// When the tag does not name a pass, the call is treated as the background pass.
			TradingPlatform.PresentationLayer.Renderers.Chart.ChartToolRendererDrawingType chartToolRendererDrawingType = TradingPlatform.PresentationLayer.Renderers.Chart.ChartToolRendererDrawingType.Background;
			if (drawingParams.Tag.ContainsKey(TradingPlatform.PresentationLayer.Renderers.Chart.ChartRendererDrawingAdvancedParamsEnum.CurrentDrawingType))
			{
				chartToolRendererDrawingType = (TradingPlatform.PresentationLayer.Renderers.Chart.ChartToolRendererDrawingType)drawingParams.Tag[TradingPlatform.PresentationLayer.Renderers.Chart.ChartRendererDrawingAdvancedParamsEnum.CurrentDrawingType];
			}
			for (int i = 0; i < this.Indicators.Count; i++)
			{
				ChartIndicatorRenderer chartIndicatorRenderer = this.Indicators[i];
				// Outside the main window, every indicator is drawn on each call. In the main
				// window, a background indicator is skipped in the Foreground pass and any other
				// indicator is skipped in the Background pass, so each is drawn once per frame.
				if (!this.mainWindow || ((!chartIndicatorRenderer.IsBackGround || chartToolRendererDrawingType != TradingPlatform.PresentationLayer.Renderers.Chart.ChartToolRendererDrawingType.Foreground) && (chartIndicatorRenderer.IsBackGround || chartToolRendererDrawingType != TradingPlatform.PresentationLayer.Renderers.Chart.ChartToolRendererDrawingType.Background)))
				{
					chartIndicatorRenderer.Draw(gr, window, windowsContainer, advParams);
				}
			}
		}

		public override bool FindMinMax(out double min,
			out double max,
			ChartWindow window)
		{
			// The sentinels are replaced by the first indicator that reports a range. Ranges [2,5]
			// and [1,3] give min 1 and max 5. If none reports, the result is false and the
			// sentinels are left in place.
			bool flag = false;
			min = double.MaxValue;
			max = double.MinValue;
			foreach (ChartIndicatorRenderer chartIndicatorRenderer in this.Indicators)
			{
				double indicatorMin;
				double indicatorMax;
				if (chartIndicatorRenderer.UseInAutoScale && chartIndicatorRenderer.FindMinMax(out indicatorMin, out indicatorMax, window))
				{
					flag = true;
					if (indicatorMin < min)
					{
						min = indicatorMin;
					}
					if (indicatorMax > max)
					{
						max = indicatorMax;
					}
				}
			}
			return flag;
		}

		public override void Dispose()
		{
			// Drops the chart reference before the base class disposes its own state.
			this.chart = null;
			base.Dispose();
		}
	}
}

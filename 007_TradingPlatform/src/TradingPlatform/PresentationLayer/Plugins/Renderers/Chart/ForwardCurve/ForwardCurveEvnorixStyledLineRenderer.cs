/*
 * Draws a forward-curve series as a polyline with a marker at each point, and answers autoscale,
 * min/max and context-menu requests for it. Draw works under locker: it gathers the points near
 * the window together with their data items, draws the line, then draws at each point either an
 * editable ring or a read-only marker chosen by CircleType. The hover and inner brushes come from
 * the selected theme; ThemeChanged rebuilds them, and the constructor calls it so they exist
 * before the first Draw. For a right-click on a point, the menu comes from the
 * OnContextMenuRequested subscriber when there is one.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Threading;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.ForwardCurve
{
	public class ForwardCurveEvnorixStyledLineRenderer : EvnorixStyledModifyableYAxisLineRenderer
	{
		private const int OuterRadius = 8;
		private const int InnerRadius = 4;
		/// <summary>
		/// When false, Draw draws only the line with no point markers.
		/// </summary>
		private bool drawCircles = true;
		/// <summary>
		/// Marker shape used for points that cannot be edited.
		/// </summary>
		private ForwardCurveEvnorixStyledLineRendererCircleType circleType;
		/// <summary>
		/// Fills the centre of editable rings; ThemeChanged sets it and hoverBrush.
		/// </summary>
		private SolidBrush innerBrush;
		private SolidBrush hoverBrush;
		/// <summary>
		/// Backing delegate for OnContextMenuRequested; GetContextMenu reads it once into a local
		/// before invoking it.
		/// </summary>
		private Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu> contextMenuRequested;

        public bool DrawCircles { get => drawCircles; set => drawCircles = value; }
        public ForwardCurveEvnorixStyledLineRendererCircleType CircleType { get => circleType; set => circleType = value; }

        public event Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu> OnContextMenuRequested
		{
			add
			{
				Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu> func = contextMenuRequested;
				Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu> func2;
				// Lock-free subscribe: the combined delegate is stored only if the field still
				// holds the value it was built from, and otherwise the loop retries with the newer
				// value, so concurrent add and remove calls are not lost.
				do
				{
					func2 = func;
					Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu> value2 = (Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu>)Delegate.Combine(func2, value);
					func = Interlocked.CompareExchange(ref this.contextMenuRequested, value2, func2);
				}
				while ((object)func != func2);
			}
			remove
			{
				Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu> func = contextMenuRequested;
				Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu> func2;
				do
				{
					func2 = func;
					Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu> value2 = (Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu>)Delegate.Remove(func2, value);
					func = Interlocked.CompareExchange(ref this.contextMenuRequested, value2, func2);
				}
				while ((object)func != func2);
			}
		}
        
		public override bool UseInAutoScale
		{
			get
			{
				// A hidden renderer is left out of autoscaling, so its values do not stretch the
				// axis.
				if (!Visible)
				{
					return false;
				}
				return base.UseInAutoScale;
			}
			set
			{
				base.UseInAutoScale = value;
			}
		}

        public ForwardCurveEvnorixStyledLineRenderer(ChartBaseSeries serie)
			: base(serie)
		{
			// Creates hoverBrush and innerBrush; Draw uses them, and they would be null without
			// this call.
			ThemeChanged(true);
		}

		public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
		{
			if (!Visible)
			{
				return;
			}
			// Holds locker while reading the series, so the data is not read while it is being
			// changed under the same lock.
			lock (locker)
			{
				if (LegendSeries == null)
				{
					return;
				}
				// Points up to 10000 px outside the client area are still kept, so segments that
				// cross the window edge are drawn; the clip set below trims them to the window.
				int num = 10000;
				Rectangle clientRectangle = window.ClientRectangle;
				RectangleF rectangleF = new Rectangle(clientRectangle.X - num, clientRectangle.Y - num, clientRectangle.Width + 2 * num, clientRectangle.Height + 2 * num);
				gr.SetClip(clientRectangle);
				SmoothingMode smoothingMode = gr.SmoothingMode;
				gr.SmoothingMode = SmoothingMode.HighQuality;
				List<PointF> list = new List<PointF>();
				List<EvnorixXYSeriesModifyableData> list2 = new List<EvnorixXYSeriesModifyableData>();
				EvnorixChartXYSeries evnorixChartXYSeries = (EvnorixChartXYSeries)this.Series;
				// list and list2 stay parallel: index j in both refers to the same point.
				for (int i = 0; i < evnorixChartXYSeries.Count; i++)
				{
					// Points whose column-1 value is NaN are skipped, so the line joins the
					// neighbouring valid points directly.
					if (!double.IsNaN(Series.GetValue(i, 1)))
					{
						PointF point = GetPoint(i, window);
						if (rectangleF.Contains(point))
						{
							list.Add(point);
							list2.Add((EvnorixXYSeriesModifyableData)(object)evnorixChartXYSeries.data[i]);
						}
					}
				}
				// Graphics.DrawLines needs at least two points, so a series with zero or one
				// usable point draws nothing.
				if (list == null || list.Count < 2)
				{
					return;
				}
				try
				{
					gr.DrawLines(pen, list.ToArray());
					if (DrawCircles)
					{
						using SolidBrush pointBrush = new SolidBrush(this.pen.Color);
						for (int j = 0; j < list.Count; j++)
						{
							// Editable points get a 16 px outer ring (radius 8) with an 8 px inner
							// dot (radius 4); a read-only renderer shows every point as a plain
							// marker.
							if (list2[j].AllowModifying && !base.ReadOnly)
							{
								SolidBrush solidBrush = pointBrush;
								// The ring switches to the hover brush while the point is being
								// dragged or is under the mouse.
								if (list2[j].IsModifyingNow || object.ReferenceEquals(hoveringItem, list2[j]))
								{
									solidBrush = this.hoverBrush;
								}
								gr.FillEllipse(solidBrush, list[j].X - 8f, list[j].Y - 8f, 16f, 16f);
								gr.FillEllipse(this.innerBrush, list[j].X - 4f, list[j].Y - 4f, 8f, 8f);
							}
							else
							{
								SolidBrush solidBrush2 = pointBrush;
								if (object.ReferenceEquals(hoveringItem, list2[j]))
								{
									solidBrush2 = this.hoverBrush;
								}
								// Read-only markers are 8 px shapes centred on the point; the
								// triangle reaches 1 px further, 5 px each way, so its area looks
								// closer to the others.
								switch (this.CircleType)
								{
								case ForwardCurveEvnorixStyledLineRendererCircleType.Circle:
									gr.FillEllipse(solidBrush2, list[j].X - 4f, list[j].Y - 4f, 8f, 8f);
									break;
								case ForwardCurveEvnorixStyledLineRendererCircleType.Square:
									gr.FillRectangle(solidBrush2, list[j].X - 4f, list[j].Y - 4f, 8f, 8f);
									break;
								case ForwardCurveEvnorixStyledLineRendererCircleType.Cross:
								{
									using Pen pen = new Pen(solidBrush2, 2f);
									gr.DrawLine(pen, list[j].X - 4f, list[j].Y - 4f, list[j].X + 4f, list[j].Y + 4f);
									gr.DrawLine(pen, list[j].X - 4f, list[j].Y + 4f, list[j].X + 4f, list[j].Y - 4f);
									break;
								}
								case ForwardCurveEvnorixStyledLineRendererCircleType.Triangle:
									gr.FillPolygon(solidBrush2, new PointF[3]
									{
										new PointF(list[j].X, list[j].Y - 4f - 1f),
										new PointF(list[j].X + 4f + 1f, list[j].Y + 4f + 1f),
										new PointF(list[j].X - 4f - 1f, list[j].Y + 4f + 1f)
									});
									break;
								}
							}
						}
					}
				}
				catch
				{
				}
				finally
				{
					// Restores the saved smoothing mode and removes the clip, so later drawing on
					// the same Graphics is not affected.
					gr.SmoothingMode = smoothingMode;
					gr.ResetClip();
				}
			}
		}

		public override NativeContextMenu GetContextMenu(NativeMouseEventArgs e, ChartBase chart)
		{
			// Hit-tests the mouse against data points in the first container's main window.
			EvnorixXYSeriesModifyableData dataItemByMouse = GetDataItemByMouse(e.Location, false, chart.WindowsContainers[0].mainWindow);
            if (dataItemByMouse != null)
            {
                var v = this.contextMenuRequested;
                // When a point is hit and a subscriber exists, that subscriber's menu is returned
                // in place of the base menu, even when it is null.
                if(v!=null) return v.Invoke((ForwardCurveEvnorixChartXYSeries)this.Series, dataItemByMouse);
            }
			return base.GetContextMenu(e, chart);
		}

		/// <summary>
		/// Scans every value in lineNumber and skips NaN. If every value is NaN it still returns
		/// true, leaving min at double.MaxValue and max at double.MinValue.
		/// </summary>
		public override bool FindMinMax(out double min, out double max, ChartWindow window)
		{
			min = double.MaxValue;
			max = double.MinValue;
			// A null or empty series reports no range.
			if (Series == null || Series.Count == 0 || Series.Length == 0)
			{
				return false;
			}
			int count = Series.Count;
			for (int i = 0; i < count; i++)
			{
				double value = Series.GetValue(i, lineNumber);
				if (!double.IsNaN(value))
				{
					min = Math.Min(min, value);
					max = Math.Max(max, value);
				}
			}
			return true;
		}

		/// <summary>
		/// Runs after the base update, then builds new brushes from the selected theme's colours.
		/// </summary>
		public override void ThemeChanged(bool applyToTable)
		{
			base.ThemeChanged(applyToTable);
			this.hoverBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
			this.innerBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
		}
	}
}

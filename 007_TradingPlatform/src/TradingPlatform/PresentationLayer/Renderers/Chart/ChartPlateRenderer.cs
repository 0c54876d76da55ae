/*
 * Draws two stacked panels of plates, one for chart overlays and one for indicators, inside a
 * chart window, and passes mouse, tooltip, context-menu and settings requests on to them. Draw
 * places the overlay panel first and starts the indicator panel just below where the overlay panel
 * ended. The last mouse position is kept from ProcessMouseMove, reset by ProcessMouseLeave, and
 * handed to both panels on every Draw so they can paint hover state. Each panel's collapsed flag
 * is saved and restored through Settings.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using 너;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;
using 너;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	public sealed class ChartPlateRenderer : ChartBaseRenderer
	{
		/// <summary>
		/// Gap in pixels added above the first panel, on top of TopPadding.
		/// </summary>
		private const int PlatesMargin = 5;

		private readonly IndicatorPlatesPanel indicatorPlates;

		private readonly OverlayPlatesPanel overlayPlates;

		private Chart ownerChart;

		private Rectangle rectangle;

		/// <summary>
		/// Becomes Point.Empty after the mouse leaves, so no plate is drawn as hovered.
		/// </summary>
		private Point mouseLocation;

		private ChartPlateRendererAlignmentMode alignmentMode;

		private int lastHeight;

		private int topPadding;

		public Rectangle Rectangle
		{
			get
			{
				return rectangle;
			}
			set
			{
				rectangle = value;
			}
		}

		/// <summary>
		/// The setter passes the mode on to both panels so their layout matches the renderer's.
		/// </summary>
		internal ChartPlateRendererAlignmentMode AlignmentMode
		{
			get
			{
				return alignmentMode;
			}
			set
			{
				alignmentMode = value;
				if (indicatorPlates != null)
				{
					indicatorPlates.AlignmentMode = value;
				}
				if (overlayPlates != null)
				{
					overlayPlates.AlignmentMode = value;
				}
			}
		}

		/// <summary>
		/// True only when neither panel has plates, and Draw then returns at once.
		/// </summary>
		public bool IsEmpty
		{
			get
			{
				if (!indicatorPlates.HasItems)
				{
					return !overlayPlates.HasItems;
				}
				return false;
			}
		}

		public int LastHeight
		{
			get
			{
				return lastHeight;
			}
			private set
			{
				lastHeight = value;
			}
		}

		public int TopPadding
		{
			get
			{
				return topPadding;
			}
			set
			{
				topPadding = value;
			}
		}

		public override bool StoreSettingsManually => true;

		/// <summary>
		/// Both panels' MoreClicked events go to the same handler. ThemeChanged runs last so the
		/// panels build their theme brushes before the first Draw.
		/// </summary>
		public ChartPlateRenderer(Chart chart)
		{
			ownerChart = chart;
			indicatorPlates = new IndicatorPlatesPanel(ownerChart);
			indicatorPlates.MoreClicked += OnObjectManagerRequested;
			overlayPlates = new OverlayPlatesPanel(ownerChart);
			overlayPlates.MoreClicked += OnObjectManagerRequested;
			AlignmentMode = ChartPlateRendererAlignmentMode.Vertical;
			ThemeChanged(applyToTable: false);
		}

		public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object? advParams = null)
		{
			ChartRendererDrawingAdvancedParams chartRendererDrawingAdvancedParams = (ChartRendererDrawingAdvancedParams)advParams;
			// Nothing is drawn unless the main price renderer's series is a ChartCashItemSeries,
			// because both panels draw against that series. The early return comes before SetClip,
			// so no clip is left set.
			if (IsEmpty || (object)chartRendererDrawingAdvancedParams.MainPriceRenderer.Series is not ChartCashItemSeries chartCashItemSeries)
			{
				return;
			}
			gr.SetClip(window.ClientRectangle);
			// Top edge of the plates. For example, rectangle.Y 0 and TopPadding 10 give 15, and an
			// info window docked at the top of the main window with height 40 moves it to 55.
			int num = rectangle.Y + PlatesMargin + TopPadding;
			if (window.IsMainWindow && ownerChart.InfoWindowRenderer != null && ownerChart.InfoWindowRenderer.DisplayVariants != 0 && ownerChart.InfoWindowRenderer.Visible && ownerChart.InfoWindowRenderer.Docked == InfoWindowDockingType.Top)
			{
				num += ownerChart.InfoWindowRenderer.LastBounds.Height;
			}
			if (overlayPlates.HasItems)
			{
				// When indicators are also shown, the overlay panel stops high enough to leave the
				// indicator panel its minimum height, but never above its own minimum. With bottom
				// 400, indicator minimum 100, top 15 and overlay minimum 50, the limit is max(300,
				// 65) = 300.
				int y = (indicatorPlates.HasItems ? Math.Max(window.ClientRectangle.Bottom - indicatorPlates.RequiredMinHeight, num + overlayPlates.RequiredMinHeight) : window.ClientRectangle.Bottom);
				overlayPlates.Draw(gr, window, num, rectangle.Right, y, chartCashItemSeries, mouseLocation);
			}
			if (indicatorPlates.HasItems)
			{
				if (overlayPlates.HasItems)
				{
					// Indicators start one pixel below the overlay panel's actual bottom, not
					// below the limit computed above.
					num = overlayPlates.BottomY + 1;
				}
				indicatorPlates.Draw(gr, window, num, rectangle.Right, window.ClientRectangle.Bottom, chartCashItemSeries, mouseLocation);
			}
			// Removes the clip so renderers drawn after this one are not limited to this window.
			gr.ResetClip();
		}

		public override void ThemeChanged(bool applyToTable)
		{
			base.ThemeChanged(applyToTable);
			overlayPlates.OnThemeChanged();
			indicatorPlates.OnThemeChanged();
		}

		internal override string GetToolTip(ChartMouseNativeEventArgs e)
		{
			if (!Visible)
			{
				return null;
			}
			// The overlay tooltip wins, and the indicator panel is asked only when the overlay
			// panel returns null.
			return overlayPlates.GetTooltip() ?? indicatorPlates.GetTooltip();
		}

		public override NativeContextMenu GetContextMenu(NativeMouseEventArgs e, ChartBase chart)
		{
			if (!Visible)
			{
				return base.GetContextMenu(e, chart);
			}
			// The hovered overlay plate takes priority, then the hovered indicator plate, and
			// otherwise the base menu is used.
			if (overlayPlates.HasHoveredPlate)
			{
				return overlayPlates.GetContextMenu(e, chart);
			}
			if (indicatorPlates.HasHoveredPlate)
			{
				return indicatorPlates.GetContextMenu(e, chart);
			}
			return base.GetContextMenu(e, chart);
		}

		public override IList<SettingItem> Settings
		{
			get
			{
				IList<SettingItem> settings = base.Settings;
				// Two boolean entries store each panel's collapsed state.
				settings.Add(new SettingItemBoolean(g.qf.냡냾(), overlayPlates.IsCollapsed, 0));
				settings.Add(new SettingItemBoolean(g.qf.냡낖(), indicatorPlates.IsCollapsed, 0));
				return settings;
			}
			set
			{
				base.Settings = value;
				SettingItem itemByName = value.GetItemByName(g.qf.냡냾());
				object obj = ((itemByName != null) ? itemByName.Value : null);
				// A missing entry, or one whose value is not a bool, leaves that panel's collapsed
				// state as it is.
				if (obj is bool b)
				{
					bool flag = b;
					overlayPlates.IsCollapsed = flag;
				}
				itemByName = value.GetItemByName(g.qf.냡낖());
				obj = ((itemByName != null) ? itemByName.Value : null);
				if (obj is bool b2)
				{
					bool flag = b2;
					indicatorPlates.IsCollapsed = flag;
				}
			}
		}

		public override void Dispose()
		{
			ownerChart = null;
			// The handlers are removed before the panels are disposed, so the panels no longer
			// raise MoreClicked into this renderer.
			overlayPlates.MoreClicked -= OnObjectManagerRequested;
			indicatorPlates.MoreClicked -= OnObjectManagerRequested;
			overlayPlates?.Dispose();
			indicatorPlates?.Dispose();
			base.Dispose();
		}

		public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
		{
			// A right click is not consumed here and is left to GetContextMenu. Otherwise the
			// indicator panel gets the click first, and the overlay panel gets it only if the
			// indicator panel did not handle it.
			if (!Visible || e.Button == NativeMouseButtons.Right)
			{
				return false;
			}
			return indicatorPlates.OnMouseDown(e) || overlayPlates.OnMouseDown(e);
		}

		public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
		{
			if (!Visible)
			{
				return false;
			}
			// Only one panel keeps a hover: the overlay panel is tried first, and whichever panel
			// reports the move clears the other's hover.
			if (overlayPlates.OnMouseMove(e))
			{
				indicatorPlates.ClearHover();
			}
			else if (indicatorPlates.OnMouseMove(e))
			{
				overlayPlates.ClearHover();
			}
			mouseLocation = e.Location;
			return base.ProcessMouseMove(e);
		}

		public override void ProcessMouseLeave(NativeMouseEventArgs e)
		{
			base.ProcessMouseEnter(e);
			// Clears hover in both panels and resets the stored location.
			overlayPlates.ClearHover();
			indicatorPlates.ClearHover();
			mouseLocation = Point.Empty;
		}

		public PlateOverlay GetPlateOverlay(ChartOverlay overlay, bool createIfNotExist = true)
		{
			// Matches by overlay reference. If none is found, the new PlateOverlay returned is not
			// added to the panel here; the panel's list only changes through UpdatePlateOverlays.
			PlateOverlay plateOverlay = overlayPlates.Plates.FirstOrDefault((PlateOverlay x) => x.ChartOverlay == overlay);
			if (plateOverlay == null && createIfNotExist)
			{
				return new PlateOverlay(overlay);
			}
			return plateOverlay;
		}

		public PlateIndicator GetPlateIndicator(ChartIndicatorRenderer renderer, bool createIfNotExist = true)
		{
			PlateIndicator plateIndicator = indicatorPlates.Plates.FirstOrDefault((PlateIndicator x) => x.Renderer == renderer);
			// A plate is created only when none exists, creation is allowed and the renderer has
			// an indicator; otherwise the result may be null.
			if (plateIndicator == null && createIfNotExist && renderer.Indicator != null)
			{
				return renderer.냯();
			}
			return plateIndicator;
		}

		public void UpdatePlateIndicators(List<PlateIndicator> plates)
		{
			// Replaces the panel's plates with the given list.
			indicatorPlates.SetPlates(plates);
		}

		public void UpdatePlateOverlays(List<PlateOverlay> plates)
		{
			overlayPlates?.SetPlates(plates);
		}

		private void OnObjectManagerRequested()
		{
			ownerChart.CallObjectManagerRequested();
		}
	}
}

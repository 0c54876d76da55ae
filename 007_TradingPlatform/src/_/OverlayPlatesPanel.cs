/*
 * Supplies the overlay-specific behaviour of a plate panel. It highlights the selected plate with
 * the theme's accent colour and builds the overlay context menu. It sends toggle, remove, settings
 * and click actions as commands to the chart's command processor. Clicking a plate makes its
 * overlay the active one.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using 난;
using PlateRendering;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Overlays;
using TradingPlatform.PresentationLayer.Renderers.Chart.Extensions;

namespace 너
{
	internal class OverlayPlatesPanel : ChartPlatesRendererBase<PlateOverlay>
	{
		/// <summary>
		/// Created in OnThemeChanged, so it stays null until that method has run once.
		/// </summary>
		private Brush selectedBrush;

		protected override string CollapseButtonGlyph
		{
			get
			{
				return g.qf.낭냤();
			}
		}

		public OverlayPlatesPanel(Chart chart)
			: base(chart)
		{
		}

		internal override void DrawPlate(Graphics gr, ChartWindow window, Pen pen, Brush brush, PlateOverlay plate, ChartCashItemSeries series, Point location)
		{
			// If the overlay's own main price series is a ChartCashItemSeries, the base drawing
			// uses that series instead of the chart's. Otherwise the plate draws itself with the
			// passed series, an offset of 0 and an empty rectangle, without the selection brush.
			ChartCashItemSeries chartCashItemSeries = (object)plate.ChartOverlay.MainPriceRenderer.Series as ChartCashItemSeries;
			if (chartCashItemSeries != null)
			{
				// The accent brush is used only for a selected, visible plate that is not hovered,
				// so hover drawing still wins.
				if (!plate.Hover && plate.Selected && IsPlateVisible(plate))
				{
					brush = selectedBrush;
				}
				base.DrawPlate(gr, window, pen, brush, plate, chartCashItemSeries, location);
			}
			else
			{
				plate.Draw(gr, window, pen, brush as SolidBrush, series, 0, Rectangle.Empty, location);
			}
		}

		public override void OnThemeChanged()
		{
			base.OnThemeChanged();
			// A new brush is created on each theme change from the selected theme's accent text
			// colour.
			selectedBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentTextColor);
		}

		protected override NativeContextMenu CreateContextMenu(NativeMouseEventArgs e, ChartBase chart)
		{
			// Every item is a command converted to a menu item with the Close click type.
			List<NativeMenuItem> list = new List<NativeMenuItem>
			{
				new ChangeOverlayVisibilityChartCommand(낒냡냭.ChartOverlay).ToNativeMenuItem(낒냡낤.CommandProcessor, NativeMenuClickType.Close, null),
				new SetActiveOverlayPlateChartCommand(낒냡냭).ToNativeMenuItem(낒냡낤.CommandProcessor, NativeMenuClickType.Close, null),
				new RemoveOverlayChartCommand(낒냡냭.ChartOverlay).ToNativeMenuItem(낒냡낤.CommandProcessor, NativeMenuClickType.Close, null),
				new NativeMenuSeparator(),
				new ShowOverlaySettingsChartCommand(낒냡냭.ChartOverlay).ToNativeMenuItem(낒냡낤.CommandProcessor, NativeMenuClickType.Close, null)
			};
			return new NativeContextMenu(Array.Empty<NativeMenuItem>())
			{
				Items = list
			};
		}

		protected override void ToggleVisibility(PlateOverlay plate)
		{
			낒냡낤.CommandProcessor.ExecuteCommand(new ChangeOverlayVisibilityChartCommand(plate.ChartOverlay));
		}

		protected override void Remove(PlateOverlay plate)
		{
			낒냡낤.CommandProcessor.ExecuteCommand(new RemoveOverlayChartCommand(plate.ChartOverlay));
		}

		protected override void OpenSettings(PlateOverlay plate)
		{
			낒냡낤.CommandProcessor.ExecuteCommand(new ShowOverlaySettingsChartCommand(plate.ChartOverlay));
		}

		protected override void OnPlateClick(PlateOverlay plate, object? parameter = null)
		{
			// Clicking a plate runs the same command as the menu's set-active item.
			낒냡낤.CommandProcessor.ExecuteCommand(new SetActiveOverlayPlateChartCommand(plate));
		}

		protected override bool IsPlateVisible(PlateOverlay plate)
		{
			// Visibility follows the overlay's main price renderer, not a flag on the plate.
			return plate.ChartOverlay.MainPriceRenderer.Visible;
		}
	}
}

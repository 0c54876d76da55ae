/*
 * Supplies the indicator-specific behaviour of a plate panel: the context menu, the actions for
 * toggle, remove and settings, and whether a plate counts as visible. Each action is sent as a
 * command to the chart's command processor instead of changing the renderer directly. The context
 * menu is rebuilt on each request, so the templates it lists are fetched at that moment.
 */
using System;
using System.Collections.Generic;
using 난;
using PlateRendering;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Indicators;
using TradingPlatform.PresentationLayer.Renderers.Chart.Extensions;

namespace 너
{
	internal sealed class IndicatorPlatesPanel : ChartPlatesRendererBase<PlateIndicator>
	{
		/// <summary>
		/// Glyph that the base panel draws on its collapse button for indicators.
		/// </summary>
		protected override string CollapseButtonGlyph
		{
			get
			{
				return g.qf.낭낤();
			}
		}

		public IndicatorPlatesPanel(Chart chart)
			: base(chart)
		{
		}

		protected override NativeContextMenu CreateContextMenu(NativeMouseEventArgs e, ChartBase chart)
		{
			// Each command becomes a menu item wired to the chart's command processor, with the
			// Close click type.
			List<NativeMenuItem> list = new List<NativeMenuItem>
			{
				new ChangeIndicatorVisibilityChartCommand(낒냡냭.Renderer).ToNativeMenuItem(낒냡낤.CommandProcessor, NativeMenuClickType.Close, null),
				new DuplicateIndicatorChartCommand(chart as Chart, 낒냡냭.Renderer).ToNativeMenuItem(낒냡낤.CommandProcessor, NativeMenuClickType.Close, null),
				new RemoveIndicatorChartCommand(chart as Chart, 낒냡냭.Renderer).ToNativeMenuItem(낒냡낤.CommandProcessor, NativeMenuClickType.Close, null),
				new NativeMenuSeparator(),
				new ShowIndicatorSettingsChartCommand(낒냡냭.Renderer).ToNativeMenuItem(낒냡낤.CommandProcessor, NativeMenuClickType.Close, null),
				new OpenIndicatorHelpChartCommand(낒냡냭.Renderer.Indicator).ToNativeMenuItem(낒냡낤.CommandProcessor, NativeMenuClickType.Close, null),
				new OpenIndicatorSourceCodeChartCommand(낒냡냭.Renderer.Indicator).ToNativeMenuItem(낒냡낤.CommandProcessor, NativeMenuClickType.Close, null)
			};
			// Templates submenu: a set-as-default command, an item that carries the renderer in
			// its Tag, a separator, and then one entry for each stored template.
			NativeMenuItem templatesItem = new NativeMenuItem
			{
				Text = loc._(g.qf.낭냭(), null, g.qf.낭너()),
				Items = new List<NativeMenuItem>
				{
					new SetAsDefaultChartCommand(낒냡냭.Renderer).ToNativeMenuItem(낒냡낤.CommandProcessor, NativeMenuClickType.Close, null),
					new NativeMenuItem
					{
						Text = loc._(g.qf.낭난(), null, g.qf.낭너()),
						Tag = 낒냡냭.Renderer,
						Action = delegate(NativeMenuItem x)
						{
							// The Tag is type-checked when the item is clicked; if it is not a
							// ChartIndicatorRenderer, nothing happens.
							if (x.Tag is ChartIndicatorRenderer chartIndicatorRenderer)
							{
								난넅.Instance.낭(chartIndicatorRenderer);
							}
						}
					},
					new NativeMenuSeparator()
				}
			};
			list.Add(templatesItem);
			// An empty array leaves only the fixed items in the submenu.
			DrawingTemplate[] templates = 난넅.Instance.낿(낒냡냭.Renderer);
			for (int i = 0; i < templates.Length; i++)
			{
				// A fresh local on each pass, so each submenu's delegates capture their own
				// template.
				DrawingTemplate template = templates[i];
				// Each template gets three actions. The first also uses the renderer from its Tag,
				// and the other two use only the template.
				templatesItem.Items.Add(new NativeMenuItem
				{
					Text = template.Name,
					Items = new List<NativeMenuItem>
					{
						new NativeMenuItem
						{
							Text = loc._(g.qf.낭냣(), null, g.qf.낭너()),
							Tag = 낒냡냭.Renderer,
							Action = delegate(NativeMenuItem x)
							{
								if (x.Tag is ChartIndicatorRenderer chartIndicatorRenderer)
								{
									((너냃)난넅.Instance).낿((IChartObjectTemplate)template, (ICustomizable)chartIndicatorRenderer, (Chart)null);
								}
							}
						},
						new NativeMenuItem
						{
							Text = loc._(g.qf.넑(), null, g.qf.낭너()),
							Action = delegate
							{
								((너냃)난넅.Instance).낿((IChartObjectTemplate)template);
							}
						},
						new NativeMenuItem
						{
							Text = loc._(g.qf.낭넎(), null, g.qf.낭너()),
							Action = delegate
							{
								((너냃)난넅.Instance).낒((IChartObjectTemplate)template);
							}
						}
					}
				});
			}
			// Built with an empty item array, and then Items is replaced with the list above.
			return new NativeContextMenu(Array.Empty<NativeMenuItem>())
			{
				Items = list
			};
		}

		protected override void ToggleVisibility(PlateIndicator plate)
		{
			낒냡낤.CommandProcessor.ExecuteCommand(new ChangeIndicatorVisibilityChartCommand(plate.Renderer));
		}

		protected override void Remove(PlateIndicator plate)
		{
			낒냡낤.CommandProcessor.ExecuteCommand(new RemoveIndicatorChartCommand(낒냡낤, plate.Renderer));
		}

		protected override void OpenSettings(PlateIndicator plate)
		{
			낒냡낤.CommandProcessor.ExecuteCommand(new ShowIndicatorSettingsChartCommand(plate.Renderer));
		}

		/// <summary>
		/// A plate's visibility follows its indicator renderer's Visible flag.
		/// </summary>
		protected override bool IsPlateVisible(PlateIndicator plate)
		{
			return plate.Renderer.Visible;
		}
	}
}

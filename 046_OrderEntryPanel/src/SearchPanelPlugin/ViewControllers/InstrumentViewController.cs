/*
 * One search result row: the instrument name and description are each split around the first
 * case-insensitive occurrence of the filter text so the match can be styled apart, followed by the
 * symbol type and exchange. The row starts collapsed; its body shows up to six plugin icons bound
 * to the instrument, and the remaining plugins go into a context menu opened by a "more" button.
 * The button controller is created in OnInitialize and used in OnPopulate, so Initialize must run
 * before Populate. Opening a plugin from that menu hands it this instrument when the plugin
 * implements ICurrentSymbol.
 */
using System.Collections.Generic;
using System.Linq;
using System.Web;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace SearchPanelPlugin.ViewControllers
{
	/// <summary>
	/// Control with one instrument - it's row in list from search result, when control is openned, it shows list of
	/// plugins, supporting this kind of instrument
	/// </summary>
	internal class InstrumentViewController : SideBarPlugin.ViewControllers.CollapserViewController
	{
		/// <summary>
		/// With 9 plugins, the first 6 become icons and the other 3 become menu items.
		/// </summary>
		private const int MAX_PANELS_COUNT = 6;

		private const string TEMPLATEITEM_INSTRUMENT_ADDITIONAL_INFO = "instrument_additional_info";
		private const string TEMPLATEITEM_INSTRUMENT_REST_PREFFIX = "instrument_rest_preffix";
		private const string TEMPLATEITEM_INSTRUMENT_HIGHLIGHT = "instrument_highlight";
		private const string TEMPLATEITEM_INSTRUMENT_REST_SUFFIX = "instrument_rest_suffix";
		private const string TEMPLATEITEM_INSTRUMENT_SHOW_MORE_BUTTON = "show_more_button";
		private const string TEMPLATEITEM_INSTRUMENT_PANELS_FOR_INSTRUMENT = "panels_for_instrument";
		private const string TEMPLATEITEM_DESCRIPTION_REST_PREFFIX = "description_rest_preffix";
		private const string TEMPLATEITEM_DESCRIPTION_HIGHLIGHT = "description_highlight";
		private const string TEMPLATEITEM_DESCRIPTION_REST_SUFFIX = "description_rest_suffix";
		private const string STYLE_CSS_CLASS_OPEN = "open";

		
		public Symbol Instrument { get; set; }

		private readonly IList<IPluginInfoBase> Plugins;

		/// <summary>
		/// Parsed once in the constructor with the filter of that moment; when the filter is not
		/// found, only Preffix holds text and HighLight and Suffix stay null.
		/// </summary>
		private HighLightParser InstrumentName { get; set; }
		private HighLightParser InstrumentDescription { get; set; }

		private ButtonViewController moreButtonViewController;

		public List<PluginIconSmallViewController> PluginsViewControllers { get; }

		/// <summary>
		/// Rebuilt on every populate and null until the first one, so a click on the button before
		/// then does nothing.
		/// </summary>
		public NativeContextMenu NativeContextMenu { get; private set; }

		public InstrumentViewController(IHtmlBindable bindedObject, Symbol instrument, string parentId, string filterName, IList<IPluginInfoBase> plugins)
			: base(bindedObject, "instrument", parentId)
		{
			Instrument = instrument;
			InstrumentName = new HighLightParser(Instrument.Name, filterName);
			InstrumentDescription = new HighLightParser(Instrument.Description, filterName);
			PluginsViewControllers = new List<PluginIconSmallViewController>();
			Plugins = plugins;
			// Sets the field rather than the Collapsed property, so the constructor issues no HTML
			// update.
			collapsed = true;
		}

		protected override void OnInitialize()
		{
			base.OnInitialize();
			// The button lives inside this row's element, addressed by the row's ElementId.
			moreButtonViewController = new ButtonViewController(BindedObject, $"{ElementId}:{TEMPLATEITEM_INSTRUMENT_SHOW_MORE_BUTTON}");
			moreButtonViewController.Click += MoreButtonViewController_Click;
			moreButtonViewController.Initialize();
		}

		protected override void OnPopulate()
		{
			base.OnPopulate();

			BindedObject.UpdateHtml(ElementId + ":" + TEMPLATEITEM_INSTRUMENT_REST_PREFFIX, HtmlAction.SetValue, InstrumentName.Preffix);
			BindedObject.UpdateHtml(ElementId + ":" + TEMPLATEITEM_INSTRUMENT_HIGHLIGHT, HtmlAction.SetValue, InstrumentName.HighLight);
			BindedObject.UpdateHtml(ElementId + ":" + TEMPLATEITEM_INSTRUMENT_REST_SUFFIX, HtmlAction.SetValue, InstrumentName.Suffix);
			BindedObject.UpdateHtml(ElementId + ":" + TEMPLATEITEM_DESCRIPTION_REST_PREFFIX, HtmlAction.SetValue, InstrumentDescription.Preffix);
			BindedObject.UpdateHtml(ElementId + ":" + TEMPLATEITEM_DESCRIPTION_HIGHLIGHT, HtmlAction.SetValue, InstrumentDescription.HighLight);
			BindedObject.UpdateHtml(ElementId + ":" + TEMPLATEITEM_DESCRIPTION_REST_SUFFIX, HtmlAction.SetValue, InstrumentDescription.Suffix);
			// Formats as type, " | ", exchange name; when Exchange is null, the part after the bar
			// is empty.
			BindedObject.UpdateHtml(ElementId + ":" + TEMPLATEITEM_INSTRUMENT_ADDITIONAL_INFO, HtmlAction.SetValue, $"{Instrument.SymbolType} | {Instrument?.Exchange?.ExchangeName}");

			moreButtonViewController.Populate();
			PupulatePlugins();
		}

		private void PupulatePlugins()
		{
			var moreItems = new List<NativeMenuItem>();
			// Starts at 1 so it equals the position of the current plugin, which makes positions 1
			// to 6 icons and later ones menu items.
			int shownPluginsCount = 1;
			foreach (var info in Plugins)
			{
				if (shownPluginsCount <= MAX_PANELS_COUNT)
				{
					// Icons are rendered into this row's panels container and bound to the
					// instrument.
					var controller = new PluginIconSmallViewController(BindedObject, info, "plugin_small", ElementId + ":" + TEMPLATEITEM_INSTRUMENT_PANELS_FOR_INSTRUMENT, Instrument);
					controller.Initialize();
					controller.Populate();
				}
				else
				{
					var menuItem = new NativeMenuItem()
					{
						Text = info.Title,
						Action = (x) =>
							{
								// The plugin is opened by name, and the callback receives the
								// created plugin instance.
								Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
								{
									Name = info.Name,
									CommandCallback = (plugin) =>
									{
										// Only plugins implementing ICurrentSymbol receive the
										// instrument; any other plugin opens without it.
										var csisp = plugin as ICurrentSymbol;
										if (csisp != null)
											csisp.CurrentSymbol = Instrument;
									}
								});
							}
					};
					moreItems.Add(menuItem);
				}
				shownPluginsCount++;
			}

			// The menu is created even when it has no items; in that case the button is hidden, so
			// it cannot be opened.
			NativeContextMenu = new NativeContextMenu()
			{
				MenuType = ContextMenuType.OnControl,
				Items = moreItems
			};

			moreButtonViewController.Visible = moreItems.Count > 0;
		}
		private void MoreButtonViewController_Click(object sender, System.EventArgs e)
		{
			if (NativeContextMenu != null)
			{
				var bounds = moreButtonViewController.Bounds;
				// The menu is anchored at the button's centre using integer division, e.g. bounds
				// (100, 20, 40, 10) give the point (120, 25).
				NativeContextMenu.Position = new System.Drawing.Point(bounds.X + bounds.Width / 2, bounds.Y + bounds.Height / 2);
				// The menu itself is shown by a separate plugin that receives it as the
				// "PARAMETER" parameter.
				Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
				{
					Name = "ContextMenuPlugin",
					Parameters = new PluginParameters("PARAMETER", NativeContextMenu)
				});
			}
		}
	}
}

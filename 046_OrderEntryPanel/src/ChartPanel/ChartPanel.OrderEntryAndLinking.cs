/*
 * Embeds an order-entry plugin in the chart panel and connects the chart to linking, indicators,
 * aggregation, drawing tools and symbol mapping. EmbedOe stores the order-entry plugin and, on the
 * window thread, gives it the saved parameters, parent, settings, symbol, quantity, account and
 * sending source. It then subscribes handlers that carry the plugin's symbol, account, visibility
 * and order-parameter changes back into the panel. Linking runs both ways: TryGetLinkingArgument
 * supplies the aggregation, range or order parameters, and HandleLinkingArgument applies incoming
 * ones, passing order parameters on to the embedded plugin. Nested hotkey classes send trade
 * actions to that plugin through a shared property.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Timers;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.CustomRenderingChart;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.MarketData;
using TradingPlatform.PresentationLayer.Plugins.Renderers;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Chart;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;
using TradingPlatform.PresentationLayer.Plugins.Services.SymbolsMapping;
using TradingPlatform.PresentationLayer.Plugins.ToolWindows;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings;
using TradingPlatform.PresentationLayer.Renderers.ColumnHeaderPainters.Base;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;


namespace ChartPanel
{
	/// <summary>
	/// Core Plugin class, must be derived from Plugin class in order to be recognized by the Terminal and TradingPlatform.PresentationLayer.Plugins.Plugin Manager
	/// </summary>
	public partial class ChartPanel : Plugin, IGetOrderParameters, IIndicatorSupportedPlugin, IAggregationSupportedPlugin,
			IDrawingToolSupportedPlugin, ISymbolsMappingDependency, ILinkable, ILinkingArgumentProvider,
			ILinkingArgumentHandler, ISupportGlobalRefreshAndReloadHistory

	{
		private bool showSideBar = true;
		private bool showToolbar = true;
		
		/// <summary>
		/// Handles the order-entry plugin's "SelectedSymbolChanged" event. It ignores empty or
		/// non-Symbol payloads and calls made before the chart exists. It assigns only when the
		/// symbol differs, so repeating the current symbol leaves CurrentSymbol untouched.
		/// </summary>
		protected virtual void OnOESymbolChanged(IPlugin plugin, object[] args)
		{
			if (args.Length == 0 || !(args[0] is Symbol) || chart == null)
				return;

			var symbol = (Symbol)args[0];

			if (this.CurrentSymbol != symbol)
				this.CurrentSymbol = symbol;
		} // OnOESymbolChanged()

		/// <summary>
		/// Unlike the symbol handler, this does not reject a payload of the wrong type: `as` turns
		/// it into null, which clears CurrentAccount. The mouse-trading button is refreshed in both
		/// cases.
		/// </summary>
		private void OnOEAccountChanged(IPlugin plugin, object[] args)
		{
			if (args.Length == 0 || chart == null)
				return;

			this.CurrentAccount = args[0] as Account;
			UpdateMouseTradingButton();
		} // OnOEAccountChanged()

		/// <summary>
		/// Rebroadcasts the order-entry plugin's parameter list to linked panels under the
		/// OrderParameters scope. A payload whose first item is not an IList&lt;SettingItem&gt; is
		/// dropped without publishing.
		/// </summary>
		private void OnOEOrderParametersChanged(IPlugin plugin, object[] args)
		{
			if (!args.Any() || !(args.First() is IList<SettingItem> parameters))
				return;
			this.PublishLinking(LinkingScope.OrderParameters, new OrderEntryLinkingArgument
			{
				OrderParameters = parameters
			});
		} // OnOEOrderParametersChanged()

		private void OnOEVisibilityChanged(IPlugin plugin, object[] args)
		{
			if (args.Length == 0 || chart == null)
				return;

			// The first argument must be a bool, because this cast throws for any other type.
			this.ShowOe = (bool)args[0];
		} // OnOEVisibilityChanged()

		private void OnShowOESettings(IPlugin plugin, object[] args)
		{
			this.ShowPanelSettings("Order Entry");
		} // OnShowOESettings()


		/// <summary>
		/// A null plugin is only logged, and any earlier oePlugin stays in place. Otherwise the
		/// plugin is stored and all window work happens in one Invoke call: parenting, settings,
		/// shared properties, layout, then event subscriptions.
		/// </summary>
		private void EmbedOe(IPlugin oePlugin)
		{
			if (oePlugin == null)
			{
				Core.Instance.Loggers.Log("Fail to assign OE to " + Title, LoggingLevel.Error);
				return;
			}

			try
			{
				
				// The field is set before the UI work, so GetActiveBrowser and the hotkeys already
				// target the new plugin even if the Invoke below fails.
				this.oePlugin = oePlugin;

				// Saved embedded parameters are populated before the plugin is parented and before
				// its settings are overwritten by oeSettings below.
				if (this.embeddedOeParameters != null)
				{
					this.oePlugin.Populate(this.embeddedOeParameters);
				}
				
				this.Window.Invoke(() =>
				{
					Application.Instance.SendCommand(new ApplicationCommandSetParent
					{
						Plugin = this.oePlugin,
						Parent = this
					});

					if (oeSettings != null)
						this.oePlugin.Settings = oeSettings;

					oePlugin.SetSharedPropertyValue("CurrentSymbol", this.symbolController.CurrentSymbol);

					// The stored quantity is pushed only when it is nonzero and the plugin
					// reports, as a bool, that no default template exists. If the property is
					// missing or is not a bool, the plugin keeps its own quantity.
					if (oeQuantity != 0)
					{
						var hasDefaultTemplate = oePlugin.GetSharedPropertyValue(SHARED_IS_DEFAULT_TEMPLATE_EXISTS_PROP_NAME);

						if (hasDefaultTemplate is bool hdt && !hdt)
							oePlugin.SetSharedPropertyValue(SHARED_QUANTITY_PROP_NAME, oeQuantity);
					}

					if (this.CurrentAccount != null)
						oePlugin.SetSharedPropertyValue("CurrentAccount", this.CurrentAccount);

					this.oePlugin.SetSharedPropertyValue("SendingSource", this.OESendingSource);

					// The panel is centered horizontally and pinned to the bottom. Its header is
					// hidden and its visibility follows IsOeVisible, and OnLayoutUpdated then lays
					// the panel out again with these values.
					this.oePlugin.Window.Layout.HorizontalAlignment = NativeHorizontalAlignment.Center;
					this.oePlugin.Window.Layout.VerticalAlignment = NativeVerticalAlignment.Bottom;
					this.oePlugin.Window.Layout.Visible = this.IsOeVisible;
					((Plugin)oePlugin).HeaderVisible = false; // HeaderVisible is the Plugin's

					this.oePlugin.Window.Browser.UpdateHtml("panel", HtmlAction.JsExecute, "noFocus");

					OnLayoutUpdated();

					// Subscriptions are made after all the initial values above have been pushed
					// into the plugin.
					this.oePlugin.SubscribeEvent("SelectedSymbolChanged", OnOESymbolChanged);
					this.oePlugin.SubscribeEvent("SelectedAccountChanged", OnOEAccountChanged);
					this.oePlugin.SubscribeEvent("OrderParametersChanged", OnOEOrderParametersChanged);
					this.oePlugin.SubscribeEvent("OnOEVisibilityChanged", OnOEVisibilityChanged);
					this.oePlugin.SubscribeEvent("OnCallOrderEntrySettings", OnShowOESettings);
				});
			}
			catch (Exception e)
			{
				// Exceptions thrown while embedding are logged rather than rethrown, so the panel
				// keeps running without a fully wired order entry.
				Core.Instance.Loggers.Log(e);
			}
		} // EmbedOe()

		/// <summary>
		/// Returns only essential settings (like current Symbol, Chart Style Type etc.)
		/// </summary>
		public override IList<SettingItem> SettingsForSymbol
		{
			// Reduces the "ChartSettings" group to UseCustomTickSize, CustomTickSize and the
			// CustomStep item, which is rebuilt under its VolumeAnalysisRenderersSet/General path.
			// For example, [UseCustomTickSize, CustomTickSize, ChartStyle,
			// VolumeAnalysisRenderersSet{General{CustomStep, X}}] becomes [UseCustomTickSize,
			// CustomTickSize, VolumeAnalysisRenderersSet{General{CustomStep}}].
			get
			{
				try
				{
					var settingsCompleteGroup = Settings.GetItemByName("ChartSettings") as SettingItemGroup;
					if (settingsCompleteGroup != null)
					{
						// CustomStep must be read before the filter on the next line replaces the
						// list, because that filter drops its parent group.
						var customStep = ((List<SettingItem>)settingsCompleteGroup.Value).GetItemByPath("VolumeAnalysisRenderersSet", "General", "CustomStep");
						settingsCompleteGroup.Value = ((List<SettingItem>)settingsCompleteGroup.Value).Where(si => si.Name == "UseCustomTickSize" || si.Name == "CustomTickSize").ToList();
						if (customStep != null)
						{
							((List<SettingItem>)settingsCompleteGroup.Value).Add(new SettingItemGroup("VolumeAnalysisRenderersSet", new List<SettingItem>
							{
								new SettingItemGroup("General", new List<SettingItem> {customStep})
							}));
						}
						return new List<SettingItem> { settingsCompleteGroup };
					}
					// Without a ChartSettings group, the result is an empty list.
					return new List<SettingItem>();
				}
				catch (Exception e)
				{
					// Any failure, such as an InvalidCastException when Value is not a
					// List<SettingItem>, is logged, and an empty list is returned.
					Core.Instance.Loggers.Log(e);
					return new List<SettingItem>();
				}
			}
		}

		/// <summary>
		/// A static dictionary, so one cache is shared by every ChartPanel instance.
		/// </summary>
		public static Dictionary<Symbol, IList<SettingItem>> SettingsForSymbolCache { get; set; } = new(); // nothing made the cache, so a symbol change failed

		/// <summary>
		/// Derived panels can override this to read a different cache than the shared static one.
		/// </summary>
		protected virtual Dictionary<Symbol, IList<SettingItem>> SettingsForSymbolCacheActive
		{
			get { return SettingsForSymbolCache; }
		}

		/// <summary>
		/// Once a plugin is embedded, its browser always takes precedence. If that plugin has no
		/// Window, null is returned and the base browser is not used.
		/// </summary>
		protected override IHTMLNativeControl GetActiveBrowser()
		{
			if (this.oePlugin != null)
				return this.oePlugin.Window?.Browser;

			return base.GetActiveBrowser();
		}

		// IIndicatorSupportedPlugin.AddIndicator()
		void IIndicatorSupportedPlugin.AddIndicator(IndicatorInfo indicatorInfo, IList<SettingItem> settings)
		{
			this.chart.AddIndicator(indicatorInfo, false, settings, null, true);
		} // IIndicatorSupportedPlugin.AddIndicator()

		// IAggregationSupportedPlugin.SetAggregation()
		void IAggregationSupportedPlugin.SetAggregation(HistoryAggregation aggregation, DateTimeRange range)
		{
			this.TfCallback(aggregation, range);
		} // IAggregationSupportedPlugin.SetAggregation()

		// IDrawingToolSupportedPlugin.AddDrawingTool()
		void IDrawingToolSupportedPlugin.AddDrawingTool(DrawingType type, IList<SettingItem> settings)
		{
			this.chart.CommandProcessor.ExecuteCommand(new CreationDrawingChartCommand(this.chart, type, settings));
		} // IDrawingToolSupportedPlugin.AddDrawingTool()

		/// <summary>
		/// Syncs the Quick OE and end-of-bar toolbar toggles with their commands' IsActive state
		/// and marks the toolbar background for repaint. Any exception is swallowed so a toolbar
		/// refresh cannot break the caller.
		/// </summary>
		private void UpdateButtons()
		{
			try
			{
				if (this.quickOEButtonViewController != null)
				{
					this.quickOEButtonViewController.Checked = showQuickOeCommand.IsActive;
				}

				if (this.endofbarButtonViewController != null)
				{
					this.endofbarButtonViewController.Checked = showEndOfBarCommand.IsActive;
				}

				topToolBarRenderer?.BGisDirty();
			}
			catch
			{
				// ignored
			}
		}

		/// <summary>
		/// A lazy iterator that yields the base symbols first and then one symbol per overlay,
		/// without removing duplicates. The chart's overlays are read only when enumeration reaches
		/// them.
		/// </summary>
		public override IEnumerable<Symbol> GetUsedSymbols()
		{
			foreach(var symbol in base.GetUsedSymbols())
				yield return symbol;

			foreach (var overlay in this.chart.Overlays)
				yield return overlay.Symbol;
		} // GetUsedSymbols()

		public override void Rollover(RolloverParameters parameters, System.Threading.CancellationToken token)
		{
			// Requests two daily bars and returns the close of the bar at offset 1 from the end.
			// With fewer than two bars it returns NaN, and the caller then skips the tool.
			double GetSymbolLastPrice(Symbol symbol)
			{
				var hd = symbol.GetHistory(Period.DAY1, symbol.HistoryType, 2);
				if (hd == null || hd.Count < 2)
					return double.NaN;

				return hd[1, SeekOriginHistory.End][PriceType.Close];
			}

			// Overlays whose symbol appears in the rollover map are switched to the new symbol and
			// reloaded, with the token passed in for cancellation.
			foreach (var overlay in this.chart.Overlays)
			{
				if (parameters.SymbolsMap.TryGetValue(overlay.Symbol, out Symbol symbol))
				{
					overlay.Symbol = symbol;
					overlay.Reload(false, token);
				}
			}

			// Only DataCacheTool drawings on the chart's main instrument are moved; a null result
			// means there is nothing to move, and the base rollover and the redraw still run.
			var tools = this.chart.Drawings.GetAll(this.chart.Instrument)?.OfType<DataCacheTool>().ToList();
			if (tools == null)
				tools = new List<DataCacheTool>();
				
			foreach (var tool in tools)
			{
				if(!parameters.SymbolsMap.TryGetValue(tool.Symbol, out Symbol symbol))
					continue;

				// The tool's symbol is replaced before the price checks. A tool skipped by a
				// `continue` below therefore keeps its new symbol with unshifted points.
				var oldSymbol = tool.Symbol;
				tool.Symbol = symbol;

				if (parameters.PriceAdjustment != RolloverPriceAdjustment.None)
				{
					// The custom value is used unless the mode is PriceGap. In that mode the value
					// is replaced by the tick distance between the old and new symbols' last
					// closes, truncated to int; for example, 2.7 ticks becomes 2.
					var adjustment = parameters.CustomPriceAdjustmentValue;
					if (parameters.PriceAdjustment == RolloverPriceAdjustment.PriceGap)
					{
						var prevPrice = GetSymbolLastPrice(oldSymbol);
						if (double.IsNaN(prevPrice))
							continue;
						var price = GetSymbolLastPrice(symbol);
						if (double.IsNaN(price))
							continue;

						adjustment = (int)symbol.CalculateTicks(prevPrice, price);
					}

					// A zero adjustment leaves the points unchanged.
					if (adjustment == 0)
						continue;

					foreach (var point in tool.Points)
					{
						// Index 1 of a point holds its price, which is shifted by the adjustment
						// in ticks of the new symbol.
						double y = point[1];
						double newY = symbol.CalculatePrice(y, adjustment);

						point[1] = newY;
					}
				}

			}

			// The base rollover runs only after the overlays and tools have been remapped. The
			// tools renderer is then repopulated and the buffer redrawn, so the shifted points
			// appear.
			base.Rollover(parameters, token);
			this.chart.ToolsRenderer.RepopulateTools();
			this.chart.RedrawBuffer();
		} // Rollover()

		IEnumerable<Symbol> ISymbolsMappingDependency.GetUsedSymbols()
		{
			return GetUsedSymbols();
		}

		public void UpdateSymbols(params Symbol[] symbols)
		{
			this.Populate(null);
		} // UpdateSymbols()

		#region ILinkable
		/// <summary>
		/// The linking state and the LinkingStateChanged event both use LinkingPluginService,
		/// fetched on every access. Handlers are attached directly to the service's event.
		/// </summary>
		public LinkingState LinkingState => this.GetService<LinkingPluginService>().LinkingState;

		public event EventHandler<LinkingEntityEventArgs> LinkingStateChanged
		{
			add => this.GetService<LinkingPluginService>().LinkingStateChanged += value;
			remove => this.GetService<LinkingPluginService>().LinkingStateChanged -= value;
		} // LinkingStateChanged()

		/// <summary>
		/// Answers three scopes and returns false with a null argument for any other. The
		/// order-parameters case returns true even when no embedded plugin supplies a value, which
		/// yields a null argument.
		/// </summary>
		public bool TryGetLinkingArgument(LinkingScope scope, out object argument)
		{
			argument = null;
			switch (scope)
			{
				case HistoryAggregationLinkingScope _:
					argument = this.CurrentHistoryAggregation;
					return true;
				case HistoryRangeLinkingScope _:
					argument = chart.Model.Range;
					return true;
				case OrderParametersLinkingScope _:
					argument = GetOrderEntryLinkingArgument();
					return true;
				default:
					return false;
			}
		}

		/// <summary>
		/// Returns false only for scopes it does not know. A wrong argument type or an unchanged
		/// value still returns true without doing anything.
		/// </summary>
		public bool HandleLinkingArgument(LinkingScope scope, object argument)
		{
			switch (scope)
			{
				case HistoryAggregationLinkingScope _:
					{
						if (!(argument is HistoryAggregation aggregation) ||
							Equals(this.CurrentHistoryAggregation, aggregation))
							return true;

						this.CurrentHistoryAggregation = aggregation;

						break;
					}
				case HistoryRangeLinkingScope _:
					{
						if (!(argument is DateTimeRange range) ||
							chart.Model.Range == range)
							return true;

						// Sets the new range through a chart command, then raises the chart's
						// range-changed notification for listeners.
						this.chart.Controller.ExecuteCommand(new ChartMvcCommand(ModelDataType.Range), range);
						this.chart.CallOnRangeChanged();

						break;
					}
				case OrderParametersLinkingScope _:
					{
						// Order parameters go to the embedded plugin. With no plugin, or one that
						// is not a handler, the call returns true.
						return (oePlugin as ILinkingArgumentHandler)?.HandleLinkingArgument(scope, argument) ?? true;
					}
				default:
					return false;
			}

			return true;
		}

		/// <summary>
		/// Returns null when no plugin is embedded, when the plugin does not provide a value, or
		/// when the value is of another type.
		/// </summary>
		private OrderEntryLinkingArgument GetOrderEntryLinkingArgument()
		{
			return (oePlugin as ILinkingArgumentProvider)?.TryGetLinkingArgument(LinkingScope.OrderParameters, out var result) == true ?
				result as OrderEntryLinkingArgument : null;
		}

		#endregion ILinkable

        private IList<SettingItem> powerTradesSettings = new List<SettingItem>();
		#region Embedded OE

		/// <summary>
		/// Every trading hotkey in this region works the same way. It needs a ChartPanel sender
		/// with keyboard trading enabled, logs the key, and writes an action code to the embedded
		/// plugin's ExecuteAction property; nothing is sent without a plugin. S sells and B buys;
		/// no modifier means market, Shift means bid and Alt means ask.
		/// </summary>
		internal class SellMarketHotkey : Hotkey
		{
			/// <summary>
			/// Class constructor 
			/// </summary>
			public SellMarketHotkey() : base(new HotkeyInformation(NativeKey.S, NativeModifierKeys.None, loc._("Sell Market"), "Sell Market")
			{
				GroupName = "Trading"
			})
			{

			}

			/// <summary> 
			/// Called when user presses the hotkey. Implement your action logic here 
			/// </summary> 
			public override void Action(object sender)
			{
				var cPanel = sender as ChartPanel;

				if (cPanel != null)
				{
                    // The enabled check comes before logging, so key presses while keyboard
                    // trading is off leave no log entry.
                    if (!cPanel.EnabledKeyBoardTrading) return;
                    
					Core.Instance.Loggers.Log($"{cPanel.Title} processing hotkey: {Information.Id}", LoggingLevel.Info);
					cPanel.oePlugin?.SetSharedPropertyValue("ExecuteAction", "sell_mkt");
				}
			}
		}

		internal class SellBidHotkey : Hotkey
		{
			/// <summary>
			/// Class constructor 
			/// </summary>
			public SellBidHotkey() : base(new HotkeyInformation(NativeKey.S, NativeModifierKeys.Shift, loc._("Sell Bid"), "Sell Bid")
			{
				GroupName = "Trading"
			})
			{

			}

			/// <summary> 
			/// Called when user presses the hotkey. Implement your action logic here 
			/// </summary> 
			public override void Action(object sender)
			{
				var cPanel = sender as ChartPanel;

				if (cPanel != null)
				{
                    if (!cPanel.EnabledKeyBoardTrading) return;
					Core.Instance.Loggers.Log($"{cPanel.Title} processing hotkey: {Information.Id}", LoggingLevel.Info);
					cPanel.oePlugin?.SetSharedPropertyValue("ExecuteAction", "sell_bid");
				}
			}
		}

		internal class SellAskHotkey : Hotkey
		{
			/// <summary>
			/// Class constructor 
			/// </summary>
			public SellAskHotkey() : base(new HotkeyInformation(NativeKey.S, NativeModifierKeys.Alt, loc._("Sell Ask"), "Sell Ask")
			{
				GroupName = "Trading"
			})
			{

			}

			/// <summary> 
			/// Called when user presses the hotkey. Implement your action logic here 
			/// </summary> 
			public override void Action(object sender)
			{
				var cPanel = sender as ChartPanel;

				if (cPanel != null)
				{
                    if (!cPanel.EnabledKeyBoardTrading) return;
					Core.Instance.Loggers.Log($"{cPanel.Title} processing hotkey: {Information.Id}", LoggingLevel.Info);
					cPanel.oePlugin?.SetSharedPropertyValue("ExecuteAction", "sell_ask");
				}
			}
		}

		internal class BuyMarketHotkey : Hotkey
		{
			/// <summary>
			/// Class constructor 
			/// </summary>
			public BuyMarketHotkey() : base(new HotkeyInformation(NativeKey.B, NativeModifierKeys.None, loc._("Buy Market"), "Buy Market")
			{
				GroupName = "Trading"
			})
			{

			}

			/// <summary> 
			/// Called when user presses the hotkey. Implement your action logic here 
			/// </summary> 
			public override void Action(object sender)
			{
				var cPanel = sender as ChartPanel;

				if (cPanel != null)
				{
                    if (!cPanel.EnabledKeyBoardTrading) return;
					Core.Instance.Loggers.Log($"{cPanel.Title} processing hotkey: {Information.Id}", LoggingLevel.Info);
					cPanel.oePlugin?.SetSharedPropertyValue("ExecuteAction", "buy_mkt");
				}
			}
		}

		internal class BuyBidHotkey : Hotkey
		{
			/// <summary>
			/// Class constructor 
			/// </summary>
			public BuyBidHotkey() : base(new HotkeyInformation(NativeKey.B, NativeModifierKeys.Shift, loc._("Buy Bid"), "Buy Bid")
			{
				GroupName = "Trading"
			})
			{

			}

			/// <summary> 
			/// Called when user presses the hotkey. Implement your action logic here 
			/// </summary> 
			public override void Action(object sender)
			{
				var cPanel = sender as ChartPanel;

				if (cPanel != null)
				{
                    if (!cPanel.EnabledKeyBoardTrading) return;
					Core.Instance.Loggers.Log($"{cPanel.Title} processing hotkey: {Information.Id}", LoggingLevel.Info);
					cPanel.oePlugin?.SetSharedPropertyValue("ExecuteAction", "buy_bid");
				}
			}
		}

		internal class BuyAskHotkey : Hotkey
		{
			/// <summary>
			/// Class constructor 
			/// </summary>
			public BuyAskHotkey() : base(new HotkeyInformation(NativeKey.B, NativeModifierKeys.Alt, loc._("Buy Ask"), "Buy Ask")
			{
				GroupName = "Trading"
			})
			{

			}

			/// <summary> 
			/// Called when user presses the hotkey. Implement your action logic here 
			/// </summary> 
			public override void Action(object sender)
			{
				var cPanel = sender as ChartPanel;

				if (cPanel != null)
				{
                    if (!cPanel.EnabledKeyBoardTrading) return;
					Core.Instance.Loggers.Log($"{cPanel.Title} processing hotkey: {Information.Id}", LoggingLevel.Info);
					cPanel.oePlugin?.SetSharedPropertyValue("ExecuteAction", "buy_ask");
				}
			}
		}

		/// <summary>
		/// Shift+X sends the cancel-orders action code through the same gate as the trade hotkeys.
		/// </summary>
		internal class CancelOrdersHotkey : Hotkey
		{
			/// <summary>
			/// Class constructor 
			/// </summary>
			public CancelOrdersHotkey() : base(new HotkeyInformation(NativeKey.X, NativeModifierKeys.Shift, loc._("Cancel Orders"), "Cancel Orders")
			{
				GroupName = "Trading"
			})
			{

			}

			/// <summary> 
			/// Called when user presses the hotkey. Implement your action logic here 
			/// </summary> 
			public override void Action(object sender)
			{
				var cPanel = sender as ChartPanel;

				if (cPanel != null)
				{
                    if (!cPanel.EnabledKeyBoardTrading) return;
					Core.Instance.Loggers.Log($"{cPanel.Title} processing hotkey: {Information.Id}", LoggingLevel.Info);
					cPanel.oePlugin?.SetSharedPropertyValue("ExecuteAction", "cancelorders");
				}
			}
		}
		#endregion
	}
}

/*
 * Makes a watchlist available as a panel plugin. GetInfo supplies its metadata and window
 * settings, and the static properties list its custom and keyboard hotkeys. Initialize registers a
 * linking service, and LinkingState and LinkingStateChanged forward to that service. Both members
 * look the service up on each use, so they rely on Initialize having run first.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;

namespace WatchlistPanel
{
	public class WatchlistPanel : Watchlist, ILinkable
	{
		public static PluginInfo GetInfo()
		{
			// The panel preset is adjusted before being placed in the PluginInfo, so these two
			// settings apply to the window this plugin opens.
			NativeWindowParameters windowParameters = NativeWindowParameters.Panel;
			windowParameters.AllowDrop = true;
			windowParameters.BrowserUsageType = TradingPlatform.PresentationLayer.Plugins.BrowserUsageType.Full;

			return new PluginInfo
			{
				Name = "WatchlistPanel",
				Title = loc.key("Watchlist"),
				Group = PluginGroup.Lists,
				ShortName = "WLi",
				SortIndex = 20,
				WindowParameters = windowParameters,
				HelpURL = "https://help.mitano.com/analytics-panels/watchlist",
				CustomProperties = new Dictionary<string, object> { { "ALLOW_MANUAL_CREATION", true } },
			};
		}

		/// <summary>
		/// Custom hotkey
		/// </summary>
		public static CustomHotkeysContainer CustomHotkeysContainer { get; set; } = new CustomHotkeysContainer
		{
			SupportedCustomHotkeys = new[] { CustomHotkeysType.Category_WatchList, CustomHotkeysType.OpenSelectedSymbol },
			CustomHotkeys = new List<CustomHotkey>
			{
				CustomHotkeysContainer.CreateCustomHotkey(CustomHotkeysType.OpenSelectedSymbol, NativeKey.None, NativeModifierKeys.None),
			}
		};

		/// <summary>
		/// Keyboard hotkeys
		/// </summary>
		public static List<Hotkey> Hotkeys { get; } = new List<Hotkey>
		{
			new Watchlist.OpenSaveSymbolListScreenHotkey(),
			new Watchlist.AddSymbolsListScreenHotkey(),
			new Watchlist.ClearTableHotkey(),
			new Watchlist.ClearCommentsHotkey(),
			new Watchlist.EnableFilterHotkey(),
		};

		public override void Initialize()
		{
			// The base watchlist is initialized before the linking service is registered. The
			// service is then set to use the table as its source.
			base.Initialize();
			this.RegisterService<LinkingPluginService>().UseTableAsSource();
		}

		/// <summary>
		/// The service is fetched on every read rather than stored in a field.
		/// </summary>
		public LinkingState LinkingState => this.GetService<LinkingPluginService>().LinkingState;

		public event EventHandler<LinkingEntityEventArgs> LinkingStateChanged
		{
			// Handlers are attached directly to the service's event, so the panel keeps no handler
			// list of its own.
			add { this.GetService<LinkingPluginService>().LinkingStateChanged += value; }
			remove { this.GetService<LinkingPluginService>().LinkingStateChanged -= value; }
		}
	}
}

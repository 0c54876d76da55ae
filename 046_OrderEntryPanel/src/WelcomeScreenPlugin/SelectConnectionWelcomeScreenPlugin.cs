/*
 * Shows a welcome window where the user picks one of two preset connections, then hands the chosen
 * connection and its workspace file name to a callback supplied by the caller. Initialize builds
 * both ConnectionItem entries, checks the first radio element and makes that entry the default
 * selection. The two onchange handlers then switch SelectedConnection between the entries.
 * Populate stores the callback passed under the "OnConnectionSelectedHandler" parameter, and a
 * start click queues that callback through the window's async invoke and closes the window.
 */
using System;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace WelcomeScreenPlugin
{
	public class SelectConnectionWelcomeScreenPlugin : Plugin
	{
		internal const string HEADER_LABEL_ID = "headerLabel";
		internal const string WELCOME_LABEL_ID = "welcomeTextLabel";

		internal const string START_BUTTON_ID = "startButton";

		internal const string CONNECTION_1_ID = "connection1";
		internal const string CONNECTION_1_INFO_ID = "connection1";
		internal const string CONNECTION_2_ID = "connection2";
		internal const string CONNECTION_2_INFO_ID = "connection2";

		/// <summary>
		/// Callback set through Populate. It stays null when no matching parameter was given, and
		/// then the start button only closes the window.
		/// </summary>
		private Action<ConnectionInfo, string> selectedConnectionHandler;

		private ConnectionItem dxFeedConnection;

		private ConnectionItem binanceConnection;

		/// <summary>
		/// Initialize sets this to the dxFeed item, and only the two radio onchange handlers
		/// replace it, so it is never null after Initialize has run.
		/// </summary>
		private ConnectionItem SelectedConnection { get; set; }

		public override Size DefaultSize => new Size(486, 396);

		public static PluginInfo GetInfo()
		{
			return new PluginInfo
			{
				Name = nameof(SelectConnectionWelcomeScreenPlugin),
				Title = "Welcome",
				TemplateName = "layoutWithOptions.html",
				FolderName = nameof(WelcomeScreenPlugin),
				WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
				{
					WindowBehavior = NativeWindowBehavior.Normal,
					CachingBehavior = CachingBehavior.NeverCache,
					HeaderVisible = true
				}
			};
		}

		public override void Initialize()
		{
			dxFeedConnection = new ConnectionItem("dxFeed", "dxFeed.xml");
			binanceConnection = new ConnectionItem("Binance", "Binance.xml");

			// The first radio is checked in the page to match the default SelectedConnection set
			// just below, so the page and the field agree before any change event.
			Window.Browser.UpdateHtml(CONNECTION_1_ID, HtmlAction.SetChecked, true.ToString());

			SelectedConnection = dxFeedConnection;

			Window.Browser.AddEventHandler(START_BUTTON_ID, "onclick", OnStartButtonClick, stopPropogation: true, "value");
			Window.Browser.AddEventHandler(CONNECTION_1_ID, "onchange", (string el, object arg) => SelectedConnection = dxFeedConnection, stopPropogation: true, "value");
			Window.Browser.AddEventHandler(CONNECTION_2_ID, "onchange", (string el, object arg) => SelectedConnection = binanceConnection, stopPropogation: true, "value");
		}

		public override void Populate(PluginParameters args = null)
		{
			base.Populate(args);
			// The pattern match takes the value only when it is an Action<ConnectionInfo, string>.
			// A null args or a value of another type leaves the current handler unchanged.
			if (args?.GetParam("OnConnectionSelectedHandler") is Action<ConnectionInfo, string> onConnectionSelectedHandler)
			{
				selectedConnectionHandler = onConnectionSelectedHandler;
			}
		}

		public override void Localize()
		{
			Window.Browser.UpdateHtml(HEADER_LABEL_ID, HtmlAction.SetInnerHtml, "Try-out the Mitano".@_());
			Window.Browser.UpdateHtml(WELCOME_LABEL_ID, HtmlAction.SetInnerHtml, "You are one step from the start of using our trading terminal. Select the testing environment to try the Mitano features right now:".@_());
			Window.Browser.UpdateHtml(CONNECTION_1_INFO_ID, HtmlAction.SetInnerHtml, "All paid features for free with 24h delayed data for limited futures & stocks + simulated trading".@_());
			Window.Browser.UpdateHtml(CONNECTION_2_INFO_ID, HtmlAction.SetInnerHtml, "Try professional features for data analysis on real-time crypto data".@_());
		}

		public override void Dispose()
		{
			Window.Browser.RemoveEventHandler(START_BUTTON_ID, "onclick", OnStartButtonClick);
		}

		private void OnStartButtonClick(string elementId, object args)
		{
			Window.InvokeAsync(() =>
			{
				// ConnectionInfo is null when no registered connection had the matching vendor
				// name, and it is passed on as it is.
				selectedConnectionHandler?.InvokeSafely(SelectedConnection.ConnectionInfo, SelectedConnection.WorkspaceName);
				return true;
			});
			Window.Close();
		}
	}

	/// <summary>
	/// Pairs a registered connection, found by its vendor name, with the workspace file name to use
	/// for it.
	/// </summary>
	internal class ConnectionItem
	{
		public ConnectionInfo ConnectionInfo { get; private set; }
		public string WorkspaceName { get; private set; }

		public ConnectionItem(string connectionName, string workspaceName)
		{
			// FirstOrDefault returns null when no connection info has this vendor name.
			// string.Equals compares ordinally, so the match is case-sensitive.
			ConnectionInfo = Core.Instance.Connections.ConnectionsInfo.FirstOrDefault(c => c.VendorName.Equals(connectionName));
			WorkspaceName = workspaceName;
		}
	}
}

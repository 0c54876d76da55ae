/*
 * Drives the status bar icons for updates, positions, orders and running algorithmic logic.
 * AsyncTick is called repeatedly, and on every sixth call it works out each icon's state, sets or
 * removes the active attribute, and stores the result in a flag. The click handlers registered in
 * OnInitialize read those flags, so a click acts only if the icon was active at the last refresh.
 * When it acts, it sends the host application a command to open or activate the matching plugin.
 */
extern alias Host;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Modules;
using TradingPlatform.PresentationLayer;
using Host::TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ControlCenter.ViewControllers
{
	/// <summary>
	/// Represents a view controller for status bar.
	/// </summary>
	sealed internal class StatusBarViewController : ViewController
	{
		#region fields
		//////// Element ids ////////
		private const string ID_STATUSBAR_ALGO = "statusbar_algo";
		private const string ID_STATUSBAR_ORDERS = "statusbar_orders";
		private const string ID_STATUSBAR_POSITIONS = "statusbar_positions";
		private const string ID_STATUSBAR_UPDATE = "statusbar_update";

		//////// Statusbar logic control ////////
		private bool statusBarUpdateActive;
		private bool statusBarPositionsActive;
		private bool statusBarOrdersActive;
		private bool statusBarAlgoActive;
		/// <summary>
		/// Counts AsyncTick calls between refreshes; it is reset to zero on each refresh.
		/// </summary>
		private int statusBarUpdateCounter;
		#endregion

		#region constructor
		/// <summary>
		/// Initializes a new instance of the <see cref="StatusBarViewController"/> class.
		/// </summary>
		/// <param name="bindedObject">Managed html bindable object.</param>
		public StatusBarViewController(IHtmlBindable bindedObject) : base(bindedObject, string.Empty)
		{
		}

		#endregion

		#region protected methods

		/// <summary>
		/// Performs initialization.
		/// </summary>
		protected override void OnInitialize()
		{
			base.OnInitialize();

			// Update status handler
			this.BindedObject.AddEventHandler(ID_STATUSBAR_UPDATE, JavaScriptEvents.Click, (string sender, object args) =>
			{
				// The flag holds the value stored at the last refresh, so the click is ignored
				// while the icon is shown inactive.
				if (this.statusBarUpdateActive)
					Host::TradingPlatform.PresentationLayer.Application.Instance.SendCommand(new ApplicationCommandOpenPlugin { Name = "AboutScreen", Marker = "one_is_enough" });
			}, true, JavaScriptEventProperties.Value);

			// Positions handler
			BindedObject.AddEventHandler(ID_STATUSBAR_POSITIONS, JavaScriptEvents.Click, (string sender, object args) =>
			{
				if (this.statusBarPositionsActive)
					Host::TradingPlatform.PresentationLayer.Application.Instance.SendCommand(new ApplicationCommandOpenPlugin { Name = "PositionsPanel", Marker = "statusbar" });
			}, true, JavaScriptEventProperties.Value);

			// Orders handler
			BindedObject.AddEventHandler(ID_STATUSBAR_ORDERS, JavaScriptEvents.Click, (string sender, object args) =>
			{
				if (this.statusBarOrdersActive)
					Host::TradingPlatform.PresentationLayer.Application.Instance.SendCommand(new ApplicationCommandOpenPlugin { Name = "OrdersPanel", Marker = "statusbar" });
			}, true, JavaScriptEventProperties.Value);

			//AlgoLogics handler
			BindedObject.AddEventHandler(ID_STATUSBAR_ALGO, JavaScriptEvents.Click, (string sender, object args) =>
			{
				if (this.statusBarAlgoActive)
				{
					// Fallback order: activate the first plugin window with active algo logic.
					// Otherwise open the order placing strategies panel if any is started, or else
					// the strategy manager if a strategy is running or paused. If none applies,
					// the click does nothing.
					var algoLogicWindow = this.FindPluginsWithAlgoLogic().FirstOrDefault();

					if (algoLogicWindow != null)
					{
						Host::TradingPlatform.PresentationLayer.Application.Instance.SendCommand(new ApplicationCommandActivatePlugin { Plugin = algoLogicWindow });
						return;
					}

					// cannot find any algo logic window, open the most valuable one
					if (TradingPlatform.BusinessLayer.Core.Instance.OrderPlacingStrategies.Created.Any(s => s.State == OrderPlacingStrategyState.Started))
					{
						Host::TradingPlatform.PresentationLayer.Application.Instance.SendCommand(new ApplicationCommandOpenPlugin { Name = "OrderPlacingStrategiesPanel" });
						return;
					}

					if (TradingPlatform.BusinessLayer.Core.Instance.Strategies.Created.Any(s => s.State == StrategyState.Running || s.State == StrategyState.Paused))
						Host::TradingPlatform.PresentationLayer.Application.Instance.SendCommand(new ApplicationCommandOpenPlugin { Name = "StrategyManagerPanel" });
				}
			}, true, JavaScriptEventProperties.Value);
		}

		#endregion

		#region public methods
		/// <summary>
		/// Performs statusbar async updating.
		/// </summary>
		public void AsyncTick()
		{
			// With the counter starting at 0, calls one to five return early and the sixth resets
			// it and refreshes, so the icons update once per six calls.
			this.statusBarUpdateCounter++;
			if (this.statusBarUpdateCounter < 6)
				return;

			this.statusBarUpdateCounter = 0;

			// sometimes errors occur during statusbar processing. use try/catch to suppress errors and show them in log
			try
			{
				// Update button
				if (this.statusBarUpdateActive = Host::TradingPlatform.PresentationLayer.Application.Instance.UpdatesManager.State == VersionManagerState.Actual)
					this.BindedObject.UpdateHtml(ID_STATUSBAR_UPDATE, HtmlAction.SetAttribute, "active");
				else
					this.BindedObject.UpdateHtml(ID_STATUSBAR_UPDATE, HtmlAction.RemoveAttribute, "active");

				// Update positions/orders counter
				if (this.statusBarPositionsActive = (TradingPlatform.BusinessLayer.Core.Instance.Positions.Length > 0))
					this.BindedObject.UpdateHtml(ID_STATUSBAR_POSITIONS, HtmlAction.SetAttribute, "active");
				else
					this.BindedObject.UpdateHtml(ID_STATUSBAR_POSITIONS, HtmlAction.RemoveAttribute, "active");

				// Each condition assigns its flag and tests the same value, so the flag and the
				// HTML attribute are set together.
				if (this.statusBarOrdersActive = (TradingPlatform.BusinessLayer.Core.Instance.Orders.Length > 0))
					this.BindedObject.UpdateHtml(ID_STATUSBAR_ORDERS, HtmlAction.SetAttribute, "active");
				else
					this.BindedObject.UpdateHtml(ID_STATUSBAR_ORDERS, HtmlAction.RemoveAttribute, "active");

				// Update algo icon
				var hasAlgoLogic = (this.FindPluginsWithAlgoLogic().Any() || TradingPlatform.BusinessLayer.Core.Instance.OrderPlacingStrategies.Created.Any(s => s.State == OrderPlacingStrategyState.Started) ||
					TradingPlatform.BusinessLayer.Core.Instance.Strategies.Created.Any(s => s.State == StrategyState.Running || s.State == StrategyState.Paused));

				// The algo icon is active when any plugin window has active algo logic, any order
				// placing strategy is started, or any strategy is running or paused. These are the
				// same sources the click handler tries.
				if (this.statusBarAlgoActive = hasAlgoLogic)
					this.BindedObject.UpdateHtml(ID_STATUSBAR_ALGO, HtmlAction.SetAttribute, "active");
				else
					this.BindedObject.UpdateHtml(ID_STATUSBAR_ALGO, HtmlAction.RemoveAttribute, "active");
			}
			catch (System.Exception ex)
			{
				// An exception is logged and ends this refresh; icons after the failing step keep
				// their previous state until the next refresh.
				TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex);
			}
		}

		#endregion

		#region private methods
		/// <summary>
		/// Search for plugins witch contains activated algo logics.
		/// </summary>
		private IEnumerable<Plugin> FindPluginsWithAlgoLogic()
		{
			// Enumerates all workspaces again on every call; entries that are not Plugin instances
			// become null through the as cast and are filtered out.
			return Host::TradingPlatform.PresentationLayer.Application.Instance.Workspaces.SelectMany(w => w.Plugins).Select(ip => ip as Plugin).Where(p => p != null && p.ContainsActiveAlgoLogic());
		}

		#endregion
	}
}

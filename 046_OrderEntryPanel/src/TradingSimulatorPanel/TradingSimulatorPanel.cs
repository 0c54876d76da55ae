/*
 * Presents one static trading simulator, shared by every panel instance, as a browser-hosted
 * panel. It builds the plugin descriptor and saves the simulator's settings plus its current
 * state. It binds buttons, labels and one row controller per symbol to the simulator. Initialize
 * subscribes to simulator events and creates the view controllers, which Populate, Localize and
 * UpdateInterface dereference with '!', so Initialize must run first. Simulator events add or
 * remove symbol rows keyed by UniqueId and refresh the controls, while Populate reconciles the
 * rows with the simulator's current symbol list. Start runs on a task and only after a licence
 * check passes.
 */
#nullable enable

using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingSimulatorPanel.Business;

namespace TradingSimulatorPanel
{
	public sealed class TradingSimulatorPanel : Plugin
	{
		/// <summary>
		/// Builds the descriptor the platform uses to list and create the panel: a panel-style
		/// window that accepts drops and hides the full-screen button, placed in the trading group,
		/// with manual creation allowed through a custom property.
		/// </summary>
		public static PluginInfo GetInfo()
		{
			NativeWindowParameters windowParameters = NativeWindowParameters.Panel;
			windowParameters.AllowDrop = true;
			windowParameters.AllowFullScreenButton = false;

			return new PluginInfo
			{
				Name = nameof(TradingSimulatorPanel),
				Title = loc.key("Trading simulator"),
				Group = PluginGroup.Trading,
				ShortName = "TrS",
				SortIndex = 50,
				WindowParameters = windowParameters,
				HelpURL = "https://help.vendor.example/trading-panels/trading-simulator",
				CustomProperties = new Dictionary<string, object>
				{
					{ "ALLOW_MANUAL_CREATION", true }
				}
			};
		}

		/// <summary>
		/// Static, so every read and write goes to the shared simulator. The getter returns the
		/// simulator's settings plus a hidden integer "savedState" holding the current state. On an
		/// exception it logs and returns whatever was added so far, possibly an empty list.
		/// </summary>
		public static IList<SettingItem> GeneralSettings
		{
			get
			{
				IList<SettingItem> settings = new List<SettingItem>();
				try
				{
					settings.AddRange(tradingSimulator.Settings);

					// HideAll keeps the state out of the settings UI while it is still saved and
					// restored with the other items.
					settings.Add(new SettingItemInteger("savedState", (int)tradingSimulator.State, 0) { VisibilityMode = VisibilityMode.HideAll });
				}
				catch (Exception ex)
				{
					Core.Instance.Loggers.Log(ex);
				}

				return settings;
			}
			set
			{
				try
				{
					// Settings are assigned before the saved state is applied, so ApplySavedState
					// runs against the newly loaded settings.
					tradingSimulator.Settings = value;

					if (value.TryGetItemByName("savedState", out var item))
					{
						// The item value must be a boxed int; anything else throws on unboxing and
						// is caught and logged below, leaving the assigned settings in place.
						var savedState = (TradingSimulatorState)(int)item.Value!;
						tradingSimulator.ApplySavedState(savedState);
					}
				}
				catch (Exception ex)
				{
					Core.Instance.Loggers.Log(ex);
				}
			}
		}

		/// <summary>
		/// One instance serves all panels and the static GeneralSettings, so a change made from one
		/// panel raises events seen by every subscribed panel.
		/// </summary>
		private static readonly Business.TradingSimulator tradingSimulator = new Business.TradingSimulator();

		public override System.Drawing.Size DefaultSize => new(this.UnitSize.Width, this.UnitSize.Height);

		private ButtonViewController? startButtonController;
		private ButtonViewController? stopButtonController;
		private ButtonViewController? settingsButtonController;
		private ButtonViewController? addButtonController;
		private LabelViewController? symbolLabel;

		/// <summary>
		/// Maps a symbol item's UniqueId to the row controller rendering it, so events and Populate
		/// can find or skip an existing row.
		/// </summary>
		private readonly Dictionary<string, ViewControllers.SymbolItemController> symbolItesmControllers = new();
		private ViewControllers.StatusLabelViewController? statusLabelController;

		public TradingSimulatorPanel() : base()
		{
			this.AllowCustomTitle = false;
		}

		/// <summary>
		/// The simulator events are subscribed before the controllers exist, and Localize is called
		/// last because it writes to every controller created here.
		/// </summary>
		public override void Initialize()
		{
			base.Initialize();

			tradingSimulator.StateChanged += Backtester_StateChanged;
			tradingSimulator.SymbolItemsAdded += TradingSimulator_SymbolItemsAdded;
			tradingSimulator.SymbolItemsRemoved += TradingSimulator_SymbolItemsRemoved;

			this.statusLabelController = new ViewControllers.StatusLabelViewController(this.Window.Browser);
			this.statusLabelController.Initialize();

			this.symbolLabel = new LabelViewController(this.Window.Browser, "symbol_lookup_label");
			this.symbolLabel.Initialize();

			this.addButtonController = new ButtonViewController(this.Window.Browser, "add");
			this.addButtonController.Initialize();
			this.addButtonController.Click += AddButtonController_Click;

			this.settingsButtonController = new ButtonViewController(this.Window.Browser, "settings");
			this.settingsButtonController.Initialize();
			this.settingsButtonController.Click += SettingsButtonController_Click;

			this.startButtonController = new ButtonViewController(this.Window.Browser, "start");
			this.startButtonController.Initialize();
			this.startButtonController.Click += StartButtonController_Click;

			this.stopButtonController = new ButtonViewController(this.Window.Browser, "stop");
			this.stopButtonController.Initialize();
			this.stopButtonController.Click += StopButtonController_Click;

			this.Localize();
		}

		public override void Populate(PluginParameters? args = null)
		{
			base.Populate(args);

			// Requires Initialize to have created these controllers.
			this.startButtonController!.Populate();
			this.stopButtonController!.Populate();

			// Reconciles rows with the simulator. For example, if the simulator holds A and B and
			// rows exist for B and C, C's row is removed and a row for A is added, leaving A and
			// B.
			var obsoleteSymbolKeys = symbolItesmControllers.Keys.Except(tradingSimulator.SymbolItems.Select(x => x.UniqueId));
			foreach (var obsoleteKey in obsoleteSymbolKeys)
			{
				RemoveController(obsoleteKey);
			}

			foreach (var symbolItem in tradingSimulator.SymbolItems)
			{
				if (!symbolItesmControllers.ContainsKey(symbolItem.UniqueId))
				{
					AddSymbolItem(symbolItem);
				}
			}

			UpdateInterface();
		}

		/// <summary>
		/// Besides static texts it relocalizes every symbol row and reruns UpdateInterface, because
		/// the status text for ReadyToRun, WaitingForConnection and Running is a localized string.
		/// </summary>
		public override void Localize()
		{
			base.Localize();

			this.UpdateTitle();

			this.statusLabelController!.Tooltip = loc._("Trading Simulator current state");
			this.symbolLabel!.Text = loc._("Symbol");
			this.addButtonController!.Tooltip = loc._("Add symbol for simulation");

			foreach (var symbolController in symbolItesmControllers.Values)
			{
				symbolController.Localize();
			}

			this.settingsButtonController!.Tooltip = loc._("Specify Trading Simulator advanced settings");

			this.startButtonController!.Text = loc._("START");
			this.stopButtonController!.Text = loc._("STOP");

			UpdateInterface();
		}

		/// <summary>
		/// Unsubscribing matters because the simulator is static: its events would otherwise keep
		/// referencing and calling into this disposed panel.
		/// </summary>
		public override void Dispose()
		{
			tradingSimulator.StateChanged -= Backtester_StateChanged;
			tradingSimulator.SymbolItemsAdded -= TradingSimulator_SymbolItemsAdded;
			tradingSimulator.SymbolItemsRemoved -= TradingSimulator_SymbolItemsRemoved;

			this.startButtonController!.Click -= StartButtonController_Click;
			this.startButtonController!.Dispose();

			this.stopButtonController!.Click -= StopButtonController_Click;
			this.stopButtonController!.Dispose();

			base.Dispose();
		}

		public override ConnectionDependency GetConnectionStateDependency()
		{
			return ConnectionDependency.NoDependency;
		}

		/// <summary>
		/// Maps the simulator state onto the controls. Settings and Add are enabled only in
		/// ParametersError and ReadyToRun. The two error states show LastError as the status text,
		/// and a state without a case leaves the controls as they were.
		/// </summary>
		private void UpdateInterface()
		{
			this.statusLabelController!.State = tradingSimulator.State;
			switch (tradingSimulator.State)
			{
				case TradingSimulatorState.ParametersError:
					this.startButtonController!.Enabled = false;
					this.startButtonController!.Visible = true;
					this.stopButtonController!.Visible = false;
					this.settingsButtonController!.Enabled = true;
					this.addButtonController!.Enabled = true;
					this.statusLabelController!.Text = tradingSimulator.LastError;
					break;
				case TradingSimulatorState.ConnectionError:
					this.startButtonController!.Enabled = true;
					this.startButtonController!.Visible = false;
					this.stopButtonController!.Visible = true;
					this.settingsButtonController!.Enabled = false;
					this.addButtonController!.Enabled = false;
					this.statusLabelController!.Text = tradingSimulator.LastError;
					break;
				case TradingSimulatorState.ReadyToRun:
					this.startButtonController!.Enabled = true;
					this.startButtonController!.Visible = true;
					this.stopButtonController!.Visible = false;
					this.settingsButtonController!.Enabled = true;
					this.addButtonController!.Enabled = true;
					this.statusLabelController!.Text = loc._("Ready to start simulation");
					break;
				case TradingSimulatorState.WaitingForConnection:
					this.startButtonController!.Enabled = true;
					this.startButtonController!.Visible = false;
					this.stopButtonController!.Visible = true;
					this.settingsButtonController!.Enabled = false;
					this.addButtonController!.Enabled = false;
					this.statusLabelController!.Text = loc._("Waiting for connection");
					break;
				case TradingSimulatorState.Running:
					this.startButtonController!.Enabled = true;
					this.startButtonController!.Visible = false;
					this.stopButtonController!.Visible = true;
					this.settingsButtonController!.Enabled = false;
					this.addButtonController!.Enabled = false;
					this.statusLabelController!.Text = loc._("Simulation is active");
					break;
			}
		}

		/// <summary>
		/// Creates the row inside the "symbols_wrapper" element and stores it by UniqueId. A second
		/// item with the same UniqueId makes Dictionary.Add throw; Populate checks ContainsKey
		/// first, but the event path calls this directly.
		/// </summary>
		private void AddSymbolItem(SimulationEnvironmentControls.Models.SymbolItem symbolItem)
		{
			var symbolItemController = new ViewControllers.SymbolItemController(this.Window.Browser, "symbols_wrapper", symbolItem, tradingSimulator);
			symbolItemController.Initialize();
			symbolItemController.Populate();
			symbolItemController.Localize();

			symbolItesmControllers.Add(symbolItem.UniqueId, symbolItemController);

			symbolItemController.ScrollIntoView();
		}

		private void AddButtonController_Click(object? sender, EventArgs e)
		{
			// No row is created here; the row appears when the simulator raises SymbolItemsAdded.
			tradingSimulator.AddSymbol();
		}

		private void SettingsButtonController_Click(object? sender, EventArgs e)
		{
			this.ShowPanelSettings(category: "View");
		}

		private void StartButtonController_Click(object? sender, EventArgs e)
		{

			if (!this.AllowedByLicence())
				return;

			// Start runs on a thread-pool task so the click handler returns at once; the UI
			// follows progress through StateChanged.
			Task.Factory.StartNew(tradingSimulator.Start);
		}

		private void StopButtonController_Click(object? sender, EventArgs e)
		{
			tradingSimulator.Stop();
		}

		private void Backtester_StateChanged()
		{
			UpdateInterface();
		}

		private void TradingSimulator_SymbolItemsAdded(SimulationEnvironmentControls.Models.SymbolItem symbolItem)
		{
			AddSymbolItem(symbolItem);
		}

		private void TradingSimulator_SymbolItemsRemoved(SimulationEnvironmentControls.Models.SymbolItem symbolItem)
		{
			RemoveController(symbolItem.UniqueId);
		}

		/// <summary>
		/// An unknown key is ignored. Otherwise the entry is dropped from the dictionary before the
		/// row's element is removed.
		/// </summary>
		private void RemoveController(string obj)
		{
			if (!symbolItesmControllers.TryGetValue(obj, out var controller)) return;

			symbolItesmControllers.Remove(obj);
			controller.Remove();
		}

		/// <summary>
		/// Counts distinct, non-null, active symbols whose connection vendor is not "Emulator" and
		/// for which neither the all-in-one nor the premium rule is blocked. Premium, crypto,
		/// multi-asset or all-in-one licences allow any count. A basic licence allows at most one
		/// such symbol, and no listed licence allows none.
		/// </summary>
		private bool AllowedByLicence()
		{
			// Определение параметров используемой лицензии
			var userSymbols = tradingSimulator
				.SymbolItems
				.Select(t => t.Symbol)
				.Distinct()
				.Where(s => s != null)
				.Where(s => s!.State == BusinessObjectState.Active)
				.Where(s => s.Connection.VendorName != "Emulator")
				.Where(s => 
					Core.Instance.RulesManager.IsAllowed("ALLINONE_PACKAGE", s).Status != TradingOperationStatus.Blocked
					&& Core.Instance.RulesManager.IsAllowed("PREMIUM_PACKAGE", s).Status != TradingOperationStatus.Blocked)
				.Count();

			// Проверка на соответствие выбранного набора использованного ресурса лицензии
			if (Core.Instance.Licences.GetLicenceRuleItem("PREMIUM_PACKAGE") != null
				|| Core.Instance.Licences.GetLicenceRuleItem("CRYPTO_PACKAGE") != null
				|| Core.Instance.Licences.GetLicenceRuleItem("MULTI_ASSET_PACKAGE") != null
				|| Core.Instance.Licences.GetLicenceRuleItem("ALLINONE_PACKAGE") != null)
			{
			}
			else if (Core.Instance.Licences.GetLicenceRuleItem("BASIC_PACKAGE") != null)
			{
				// Example: a basic licence with two qualifying symbols gives 2 > 1, so the error
				// is raised and Start is not launched.
				if (userSymbols > 1)
				{
					Core.Instance.Licences.OnLicenceCheckError(
						"Your license does not allow to use Trading Simulator", string.Empty);
					return false;
				}
			}
			else
			{
				if (userSymbols > 0)
				{
					Core.Instance.Licences.OnLicenceCheckError(
						"Your license does not allow to use Trading Simulator", string.Empty);
					return false;
				}
			}
			return true;
		}
	}
}

/*
 * Hosts the Market Replay panel: it drives one shared, process-wide MarketReplay player through
 * browser-hosted buttons, a speed slider and two environment-settings views. Initialize builds and
 * wires the view controllers. Populate refreshes the player and the views. Button, slider and key
 * handlers change the player's state or speed. The player's StateChanged event and the async timer
 * feed back into UpdateInterface, UpdateSpeedControllers and the info label. Starting a run first
 * passes a licence check that is compiled in by the symbol defined here, then a parameter check.
 */
#define mitano_licences

#region

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using EmulatorBasedHelper.CustomRequests;
using MarketReplayPanel.Business;
using MarketReplayPanel.ViewControllers;
using SimulationEnvironmentControls.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

#endregion

namespace MarketReplayPanel;

/// <summary>
/// Every instance of the panel shares the one static player, so what one panel starts, pauses or
/// stops is what the others show.
/// </summary>
public sealed class MarketReplayPanel : Plugin
{
	#region Static Methods

	/// <summary>
	/// Reports the panel's registration data to the host; the window parameters are copied from the
	/// Panel preset and then adjusted before they are attached.
	/// </summary>
	public static PluginInfo GetInfo()
	{
		var pluginNativeWindowParameters = NativeWindowParameters.Panel;
		pluginNativeWindowParameters.AllowDrop = true;
		pluginNativeWindowParameters.ResizeMode = NativeResizeMode.ResizeBottomWidth;
		pluginNativeWindowParameters.CachingBehavior = CachingBehavior.HideCache;
		pluginNativeWindowParameters.HeaderVisible = true;
		pluginNativeWindowParameters.AllowActionsButton = true;
		pluginNativeWindowParameters.AllowCloseButton = true;
		pluginNativeWindowParameters.AllowMaximizeButton = true;
		pluginNativeWindowParameters.AllowFullScreenButton = false;

		var result = new PluginInfo
		{
			Name = nameof(MarketReplayPanel),
			Title = loc.key("Market Replay"),
			Group = PluginGroup.Common,
			ShortName = "MaR",
			SortIndex = 60,
			WindowParameters = pluginNativeWindowParameters,
			HelpURL = "https://help.tradingplatform.example/trading-panels/history-player",
			CustomProperties = new Dictionary<string, object>
			{
				{
					"ALLOW_MANUAL_CREATION",
					true
				}
			}
		};

		return result;
	}

	#endregion

	#region Fields

	private const string HTML_ID_INFO_LABEL = "infoLabel";
	/// <summary>
	/// Created once in the static constructor and never replaced; all instances and all static
	/// members read this same object.
	/// </summary>
	private static readonly MarketReplay historyPlayer;

	private EnviromentSettingsEditableViewController enviromentEditableViewController;
	private EnviromentSettingsLockedViewController enviromentLockedViewController;
	private ButtonViewController pauseButtonViewController;
	private ButtonViewController resumeButtonViewController;
	private ButtonViewController stepButtonController;
	private SliderViewController sliderViewController;
	private ButtonViewController startButtonController;
	private ButtonViewController stopButtonController;

	#endregion Fields

	#region Constructors

	static MarketReplayPanel() => historyPlayer = new MarketReplay();

	/// <summary>
	/// Subscribes to the static player's event per instance, so each panel needs the matching
	/// unsubscribe in Dispose or the player keeps it reachable.
	/// </summary>
	public MarketReplayPanel()
	{
		AllowCustomTitle = false;
		historyPlayer.StateChanged += Backtester_StateChanged;
	}

	#endregion

	#region Properties

	public override bool AllowSaveTemplates => false;

	/// <summary>
	/// Two layout units wide and one unit tall.
	/// </summary>
	public override Size DefaultSize => new(UnitSize.Width * 2, UnitSize.Height);

	#endregion Properties

	#region Methods

	/// <summary>
	/// Creates every view controller against the window's browser, and only afterwards calls
	/// Localize, which writes to these controllers and would fail on any that are still null.
	/// </summary>
	public override void Initialize()
	{
		base.Initialize();

		this.enviromentEditableViewController = new EnviromentSettingsEditableViewController(this.Window.Browser, historyPlayer);
		this.enviromentEditableViewController.Initialize();

		this.enviromentLockedViewController = new EnviromentSettingsLockedViewController(this.Window.Browser, historyPlayer);
		this.enviromentLockedViewController.Initialize();

		// The string argument names the browser element that each button controller binds to.
		this.pauseButtonViewController = new ButtonViewController(this.Window.Browser, "pause");
		this.pauseButtonViewController.Initialize();
		this.pauseButtonViewController.Click += this.PauseButtonViewController_Click;
		this.resumeButtonViewController = new ButtonViewController(this.Window.Browser, "resume");
		this.resumeButtonViewController.Initialize();
		this.resumeButtonViewController.Click += this.ResumeButtonViewController_Click;

		this.stepButtonController = new ButtonViewController(this.Window.Browser, "forward");
		this.stepButtonController.Initialize();
		this.stepButtonController.Click += this.StepButtonController_Click;

		this.startButtonController = new ButtonViewController(this.Window.Browser, "start");
		this.startButtonController.Initialize();
		this.startButtonController.Click += this.StartButtonController_Click;

		this.stopButtonController = new ButtonViewController(this.Window.Browser, "stop");
		this.stopButtonController.Initialize();
		this.stopButtonController.Click += this.StopButtonController_Click;

		this.sliderViewController = new SliderViewController(this.Window.Browser, "speedSelector", "panel");
		this.sliderViewController.Initialize();
		this.sliderViewController.ValueChanged += this.SliderViewController_ValueChanged;
		this.sliderViewController.StepsCount = 10;
		// Seeds the slider from the player's current speed, since the static player may already be
		// running at a speed set from another panel.
		this.sliderViewController.CurrentStep = ConvertPlayerSpeedToStep(historyPlayer.CurrentHistoryPlayerSpeed);

		this.Localize();
	}

	/// <summary>
	/// Reloads the shared player first, so the views populated afterwards read its refreshed
	/// symbols and state.
	/// </summary>
	public override void Populate(PluginParameters args = null)
	{
		base.Populate(args);

		historyPlayer.Populate();

		// A run in progress that uses any Fake symbol is stopped on a background task;
		// UpdateInterface below may still show the old state until StateChanged fires.
		if (historyPlayer.State != BacktesterState.Stopped && historyPlayer.SymbolItems.Any(it => it.Symbol != null && it.Symbol.State == BusinessObjectState.Fake))
			Task.Factory.StartNew(() => historyPlayer.Stop());

		this.enviromentEditableViewController.Populate();
		this.enviromentLockedViewController.Populate();

		this.pauseButtonViewController.Populate();
		this.resumeButtonViewController.Populate();
		this.stepButtonController.Populate();
		this.sliderViewController.Populate();

		this.UpdateInterface();
	}

	public override void OnKeyDown(NativeKeyEventArgs ev)
	{
		base.OnKeyDown(ev);

		// The type pattern binds tighter than &&, so this reads as (Space or F5) and Running; the
		// step is requested whether or not playback is paused.
		if (ev.Key is NativeKey.Space or NativeKey.F5 && historyPlayer.State == BacktesterState.Running)
			this.StepButtonController_Click(this.stepButtonController, EventArgs.Empty);
	}

	public override void Localize()
	{
		//since panel could have runtime name, we have to update panel's title manually during localization
		base.Localize();
		this.UpdateTitle();

		this.Window.Browser.UpdateHtml("rangeLabel", HtmlAction.SetText, loc._("History range:"));

		this.Window.Browser.UpdateHtml("table_header_symbol", HtmlAction.SetText, loc._("Symbol"));
		this.Window.Browser.UpdateHtml("table_header_timeframe", HtmlAction.SetText, loc._("Build from"));
		this.Window.Browser.UpdateHtml("table_header_type", HtmlAction.SetText, loc._("Executing type"));

		this.enviromentEditableViewController.Localize();

		this.pauseButtonViewController.Tooltip = loc._("Pause simulation");
		this.resumeButtonViewController.Tooltip = loc._("Resume simulation");
		this.stepButtonController.Tooltip = loc._("One step forward");

		this.startButtonController.Text = loc._("START");
		this.startButtonController.Tooltip = loc._("Start simulation");
		this.stopButtonController.Text = loc._("STOP");
		this.stopButtonController.Tooltip = loc._("Stop simulation");
	}

	/// <summary>
	/// Merges the connection ids each assigned symbol depends on, skipping unset symbols; Distinct
	/// removes ids shared by several symbols, and the behaviour allows a single panel instance.
	/// </summary>
	public override ConnectionDependency GetConnectionStateDependency()
	{
		var connections = new List<string>();
		foreach (var symbolItem in historyPlayer.SymbolItems)
		{
			if (symbolItem.Symbol == null)
				continue;

			connections.AddRange(symbolItem.Symbol.GetConnectionStateDependency().DependentConnectionsIds);
		}

		return new ConnectionDependency
		{
			Behavior = ConnectionDependencyBehavior.OnlyOnePluginInstance,
			DependentConnectionsIds = connections.Distinct().ToArray()
		};
	}

	/// <summary>
	/// Runs on each async timer tick and rewrites the info label from the player's current state.
	/// </summary>
	public override void OnAsyncTimer()
	{
		base.OnAsyncTimer();

		switch (historyPlayer.State)
		{
			case BacktesterState.Running:
				this.enviromentLockedViewController?.OnAsyncTimer();

				string message = loc._("Simulation in progress...");
				var type = InfoLabelType.General;
				// Queue thresholds are strict: a depth of 100 keeps the normal message, 101 to
				// 1000 is a warning (1000 itself is still a warning), and 1001 or more is shown as
				// danger.
				if (historyPlayer.QueueDepth > 1000)
				{
					message = loc._($"Processing delay: {historyPlayer.QueueDepth} messages");
					type = InfoLabelType.Danger;
				}
				else if (historyPlayer.QueueDepth > 100)
				{
					message = loc._($"Processing delay: {historyPlayer.QueueDepth} messages");
					type = InfoLabelType.Warning;
				}

				this.SetInfoLabelText(message, type);

				break;

			case BacktesterState.Caching:
				this.SetInfoLabelText(loc._("Caching history: ") + historyPlayer.StateDetails);
				break;

			// Stopped and Initing, like any other state, clear the label.
			default:
				this.SetInfoLabelText(string.Empty);
				break;
		}
	}

	#region General Panel Settings

	/// <summary>
	/// Passes straight through to the static player; a failing read is logged and yields an empty
	/// list, and a failing write is logged and dropped, so callers never see the exception.
	/// </summary>
	public static IList<SettingItem> GeneralSettings
	{
		get
		{
			try
			{
				return historyPlayer.Settings;
			}
			catch (Exception e)
			{
				Core.Instance.Loggers.Log(e);
				return new List<SettingItem>();
			}
		}
		set
		{
			try
			{
				historyPlayer.Settings = value;
			}
			catch (Exception e)
			{
				Core.Instance.Loggers.Log(e);
			}
		}
	}

	/// <summary>
	/// Removes this instance's handler from the static player before the base class tears the
	/// window down.
	/// </summary>
	public override void Dispose()
	{
		historyPlayer.StateChanged -= this.Backtester_StateChanged;
		base.Dispose();
	}

	#endregion

	#region Protected methods

	/// <summary>
	/// Hides the layout and duplicate entries whenever they exist, then lets the base class show
	/// the menu.
	/// </summary>
	protected override void ShowContextMenu(NativeContextMenu contextMenu)
	{
		if (this.LayoutItem != null)
			this.LayoutItem.Visible = false;

		if (this.DuplicatePanelItem != null)
			this.DuplicatePanelItem.Visible = false;

		base.ShowContextMenu(contextMenu);
	}

	#endregion

	#region Handlers

	/// <summary>
	/// A failed licence check is reported through the licence service and ends the click, so the
	/// parameter check and Start are never reached.
	/// </summary>
	private void StartButtonController_Click(object sender, EventArgs e)
	{
		try
		{
			CheckLicence();
		}
		catch (Exception ex)
		{
			Core.Instance.Licences.OnLicenceCheckError(ex.Message, string.Empty);
			return;
		}

		// The error text comes from the player; with invalid parameters only the message box
		// appears and the player is left alone.
		if (historyPlayer.IsValidParameters(out string additionalErrors))
			historyPlayer.Start();
		else
			Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
			{
				Buttons = MessageBoxButton.OK,
				Message = "Incorrect environment settings:",
				AdditionalErrorStrings = new List<string> { additionalErrors }
			}, this.ID);
	}

	/// <summary>
	/// The player stops only after the user answers Yes, and the stop runs on a background task
	/// rather than in the dialog callback.
	/// </summary>
	private void StopButtonController_Click(object sender, EventArgs e)
	{
		Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
		{
			Buttons = MessageBoxButton.YesNo,
			Message = loc._("Do you really want to stop Market Replay? This action will delete all test results."),
			Callback = result =>
			{
				if (result != MessageBoxResult.Yes)
					return;

				Task.Factory.StartNew(() => historyPlayer.Stop());
			}
		}, this.ID);
	}

	/// <summary>
	/// Fires on every player state change and re-syncs all of the panel's controls.
	/// </summary>
	private void Backtester_StateChanged() => this.UpdateInterface();

	/// <summary>
	/// Maps the slider's new step to a speed request, then re-syncs the pause, resume and step
	/// buttons.
	/// </summary>
	private void SliderViewController_ValueChanged(ViewController viewController)
	{
		if (historyPlayer != null)
			historyPlayer.CurrentHistoryPlayerSpeed = ConvertStepToPlayerSpeed(this.sliderViewController.CurrentStep);

		this.UpdateSpeedControllers();
	}

	private void PauseButtonViewController_Click(object sender, EventArgs e)
	{
		historyPlayer.CurrentHistoryPlayerSpeed = new SetHistoryPlayerSpeedRequest { HistoryPlayerSpeed = HistoryPlayerSpeed.Pause };
		this.UpdateSpeedControllers();
	}

	/// <summary>
	/// Resumes at the speed the slider currently shows, not at whatever speed was in use before the
	/// pause.
	/// </summary>
	private void ResumeButtonViewController_Click(object sender, EventArgs e)
	{
		historyPlayer.CurrentHistoryPlayerSpeed = ConvertStepToPlayerSpeed(this.sliderViewController.CurrentStep);
		this.UpdateSpeedControllers();
	}

	private void StepButtonController_Click(object sender, EventArgs e) => historyPlayer.MakeStep();

	#endregion

	#region Private methods

	/// <summary>
	/// The step-button setting made here is overwritten by UpdateSpeedControllers, which decides it
	/// from both pause and state. States not listed in the switch leave visibility as it was.
	/// </summary>
	private void UpdateInterface()
	{
		BacktesterState state = historyPlayer.State;

		this.stepButtonController.Enabled = state == BacktesterState.Running;

		this.UpdateSpeedControllers();

		switch (state)
		{
			case BacktesterState.Stopped:
				this.enviromentEditableViewController.Visible = true;
				this.enviromentLockedViewController.Visible = false;
				this.startButtonController.Visible = true;
				this.stopButtonController.Visible = false;
				break;

			case BacktesterState.Caching:
			case BacktesterState.Initing:
			case BacktesterState.Running:
				this.enviromentEditableViewController.Visible = false;
				this.enviromentLockedViewController.Visible = true;
				// Refreshes the locked view every time it is shown, so it reflects the run's
				// settings.
				this.enviromentLockedViewController.Populate();

				this.startButtonController.Visible = false;
				this.stopButtonController.Visible = true;
				break;
		}
	}

	/// <summary>
	/// Paused playback shows Resume and allows stepping, but only while Running; otherwise Pause is
	/// shown and stepping stays disabled, so single steps are possible only while paused.
	/// </summary>
	private void UpdateSpeedControllers()
	{
		if (historyPlayer.CurrentHistoryPlayerSpeed.HistoryPlayerSpeed == HistoryPlayerSpeed.Pause)
		{
			this.pauseButtonViewController.Visible = false;
			this.resumeButtonViewController.Visible = true;
			this.resumeButtonViewController.Enabled = historyPlayer.State == BacktesterState.Running;
			this.stepButtonController.Enabled = historyPlayer.State == BacktesterState.Running;
		}
		else
		{
			this.pauseButtonViewController.Visible = true;
			this.resumeButtonViewController.Visible = false;
			this.pauseButtonViewController.Enabled = historyPlayer.State == BacktesterState.Running;
			this.stepButtonController.Enabled = false;
		}
	}

	/// <summary>
	/// Chooses the label colour from the selected theme; General and any other value use the
	/// primary text colour.
	/// </summary>
	private void SetInfoLabelText(string text, InfoLabelType infoLabelType = InfoLabelType.General)
	{
		Color color = infoLabelType switch
		{
			InfoLabelType.Warning => Application.Instance.Themes.SelectedTheme.WarningColor,
			InfoLabelType.Danger => Application.Instance.Themes.SelectedTheme.DangerColor,
			_ => Application.Instance.Themes.SelectedTheme.PrimaryTextColor
		};

		this.Window.Browser.UpdateHtml(HTML_ID_INFO_LABEL, HtmlAction.SetText, text);
		// Alpha is always written as 255, whatever the theme colour's own alpha is.
		this.Window.Browser.UpdateHtml(HTML_ID_INFO_LABEL, HtmlAction.ChangeStyleFontColor, $"rgba({color.R}, {color.G}, {color.B}, 255)");
	}

	/// <summary>
	/// Calls to this method are compiled out unless one of these symbols is defined. This file
	/// defines mitano_licences, so the check is kept.
	/// </summary>
	[Conditional("mitano_licences")]
	[Conditional("_3rd_dimension_licences")]
	[Conditional("ralnelor_licences")]
	[Conditional("mitano_br_licences")]
	[Conditional("talritro_licences")]
	[Conditional("garmerix_licences")]
	[Conditional("mirero_licences")]
	[Conditional("coincidence_licences")]
	[Conditional("cylelix_licenses")]
	[Conditional("vt_terminal_licences")]
	[Conditional("mitano_de_licences")]
	[Conditional("zalvivan_licences")]
	[Conditional("total_trading_terminal_licences")]
	private static void CheckLicence()
	{
		// Holding any one of these four package rules skips the per-symbol counting entirely.
		var rule = Core.Instance.Licences.GetLicenceRuleItem("ALLINONE_PACKAGE") ??
		           Core.Instance.Licences.GetLicenceRuleItem("PREMIUM_PACKAGE") ??
		           Core.Instance.Licences.GetLicenceRuleItem("CRYPTO_PACKAGE") ??
		           Core.Instance.Licences.GetLicenceRuleItem("MULTI_ASSET_PACKAGE");

		if (rule == null)
		{
			// Counts real symbols that the rules manager allows under neither ALLINONE_PACKAGE nor
			// PREMIUM_PACKAGE; unset and Fake symbols are never counted.
			int allowedSymbolsCount = historyPlayer.SymbolItems.Where(t => t.Symbol != null && t.Symbol.State == BusinessObjectState.Real)
				.Where(t => Core.Instance.RulesManager
					.IsAllowed("ALLINONE_PACKAGE", t.Symbol).Status != TradingOperationStatus.Allow &&
				            Core.Instance.RulesManager
					            .IsAllowed("PREMIUM_PACKAGE", t.Symbol).Status !=
				            TradingOperationStatus.Allow).Count();
			var basicPackage = Core.Instance.Licences.GetLicenceRuleItem("BASIC_PACKAGE");
			// Without BASIC_PACKAGE one such symbol is already refused; with it, one is accepted
			// and two are refused.
			if (basicPackage == null)
			{
				if (allowedSymbolsCount > 0)
					throw new Exception("Your license does not allow to use Market Replay");
			}
			else if (allowedSymbolsCount > 1)
				throw new Exception("Your license does not allow to use Market Replay");
		}

		// Each of these two helper calls is kept only when its own conditional symbol is defined;
		// any exception they throw reaches the Start handler.
		CheckLicenceGarmeRix();

		CheckLicenceMitanoin();
	}

	/// <summary>
	/// Applies a stricter rule: only ALLINONE_PACKAGE or MULTI_ASSET_PACKAGE exempt, and a symbol
	/// counts unless ALLINONE_PACKAGE allows it. The same BASIC_PACKAGE limit of one symbol
	/// follows.
	/// </summary>
	[Conditional("garmerix_licences")]
	private static void CheckLicenceGarmeRix()
	{
		var rule = Core.Instance.Licences.GetLicenceRuleItem("ALLINONE_PACKAGE") ??
		           Core.Instance.Licences.GetLicenceRuleItem("MULTI_ASSET_PACKAGE");

		if (rule != null)
			return;

		int allowedSymbolsCount = historyPlayer.SymbolItems.Where(t => t.Symbol != null && t.Symbol.State == BusinessObjectState.Real)
			.Where(t => Core.Instance.RulesManager
				.IsAllowed("ALLINONE_PACKAGE", t.Symbol).Status !=
			            TradingOperationStatus.Allow).Count();

		if (Core.Instance.Licences.GetLicenceRuleItem("BASIC_PACKAGE") == null)
		{
			if (allowedSymbolsCount > 0)
				throw new Exception("Your license does not allow to use Market Replay");
		}
		else if (allowedSymbolsCount > 1)
			throw new Exception("Your license does not allow to use Market Replay");
	}

	/// <summary>
	/// This runs only if mitano_in_licences is defined and CheckLicence itself is compiled in. It
	/// requires PREMIUM_PACKAGE or ALLINONE_PACKAGE, whatever the symbols are.
	/// </summary>
	[Conditional("mitano_in_licences")]
	private static void CheckLicenceMitanoin()
	{
		var rule2 = Core.Instance.Licences.GetLicenceRuleItem("PREMIUM_PACKAGE") ??
		            Core.Instance.Licences.GetLicenceRuleItem("ALLINONE_PACKAGE");

		if (rule2 == null)
			throw new Exception("Your license does not allow to use Market Replay");
	}

	/// <summary>
	/// Inverse of ConvertStepToPlayerSpeed. For Normal speed, a DelayFrequency of 1 selects steps 0
	/// to 4 by delay, for example 150 ms gives step 2, while frequencies 10 to 1000 give steps 5 to
	/// 9 whatever the delay is. Maximum gives 10, and any unmatched combination, such as a 200 ms
	/// delay, falls back to step 0.
	/// </summary>
	private static ulong ConvertPlayerSpeedToStep(SetHistoryPlayerSpeedRequest speedRequest)
	{
		return speedRequest.HistoryPlayerSpeed switch
		{
			HistoryPlayerSpeed.Normal => speedRequest.DelayFrequency switch
			{
				1 => speedRequest.Delay.TotalMilliseconds switch
				{
					500 => 0,
					300 => 1,
					150 => 2,
					50 => 3,
					10 => 4,
					_ => 0
				},
				10 => 5,
				50 => 6,
				100 => 7,
				500 => 8,
				1000 => 9,
				_ => 0
			},

			HistoryPlayerSpeed.Maximum => 10,
			_ => 0,
		};
	}

	/// <summary>
	/// Steps 0 to 4 shorten the delay from 500 ms to 10 ms without setting DelayFrequency. Steps 5
	/// to 9 keep the 10 ms delay and raise DelayFrequency from 10 to 1000. Step 10 or any larger
	/// value selects Maximum.
	/// </summary>
	private static SetHistoryPlayerSpeedRequest ConvertStepToPlayerSpeed(ulong step)
	{
		return step switch
		{
			0 => new SetHistoryPlayerSpeedRequest { HistoryPlayerSpeed = HistoryPlayerSpeed.Normal, Delay = TimeSpan.FromMilliseconds(500) },
			1 => new SetHistoryPlayerSpeedRequest { HistoryPlayerSpeed = HistoryPlayerSpeed.Normal, Delay = TimeSpan.FromMilliseconds(300) },
			2 => new SetHistoryPlayerSpeedRequest { HistoryPlayerSpeed = HistoryPlayerSpeed.Normal, Delay = TimeSpan.FromMilliseconds(150) },
			3 => new SetHistoryPlayerSpeedRequest { HistoryPlayerSpeed = HistoryPlayerSpeed.Normal, Delay = TimeSpan.FromMilliseconds(50) },
			4 => new SetHistoryPlayerSpeedRequest { HistoryPlayerSpeed = HistoryPlayerSpeed.Normal, Delay = TimeSpan.FromMilliseconds(10) },

			5 => new SetHistoryPlayerSpeedRequest { HistoryPlayerSpeed = HistoryPlayerSpeed.Normal, Delay = TimeSpan.FromMilliseconds(10), DelayFrequency = 10 },
			6 => new SetHistoryPlayerSpeedRequest { HistoryPlayerSpeed = HistoryPlayerSpeed.Normal, Delay = TimeSpan.FromMilliseconds(10), DelayFrequency = 50 },
			7 => new SetHistoryPlayerSpeedRequest { HistoryPlayerSpeed = HistoryPlayerSpeed.Normal, Delay = TimeSpan.FromMilliseconds(10), DelayFrequency = 100 },
			8 => new SetHistoryPlayerSpeedRequest { HistoryPlayerSpeed = HistoryPlayerSpeed.Normal, Delay = TimeSpan.FromMilliseconds(10), DelayFrequency = 500 },
			9 => new SetHistoryPlayerSpeedRequest { HistoryPlayerSpeed = HistoryPlayerSpeed.Normal, Delay = TimeSpan.FromMilliseconds(10), DelayFrequency = 1000 },

			_ => new SetHistoryPlayerSpeedRequest { HistoryPlayerSpeed = HistoryPlayerSpeed.Maximum },
		};
	}

	#endregion

	#endregion
}

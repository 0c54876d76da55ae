/*
 * Edits a backtesting environment model through a collapsible HTML panel: the from/to dates, an
 * optional separate quote-generation start, and a list of symbol items. Child controls are created
 * and wired in OnInitialize and filled from the model in OnPopulate, so Initialize must come
 * before Populate. Dates are stored in UTC on the model and shown in the selected time zone,
 * converted both ways by Core.Instance.TimeUtils. Symbol rows are rebuilt from the model on
 * populate and on removal, while adding a symbol appends one row. Settings requests, for the whole
 * environment or for one symbol, open the settings plugin through an application command.
 */
using System;
using System.Collections.Generic;

using SimulationEnvironmentControls.Models;
using SimulationEnvironmentControls.ViewControllers;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.DateTimeViewController;

namespace BacktestOptimizePanel.ViewControllers
{
	internal sealed class BacktestingEnvironmentViewController : CollapserViewController
	{
		#region Controls
		private DateTimeViewController fromDateTimeViewController;
		private DateTimeViewController toDateTimeViewController;
		private ButtonViewController addSymbolViewController;
		private CheckBoxViewController useQuoteGenDateTimeViewController;
		private DateTimeViewController quoteGenDateTimeViewController;
		private ButtonViewController settingsButtonController;
		#endregion Controls

		#region Fields
		private const string HTML_ID_SYMBOLS_WRAPPER = "symbols_wrapper";

		/// <summary>
		/// One row controller for each symbol item currently rendered, kept so that their handlers
		/// can be detached and the rows disposed before a rebuild.
		/// </summary>
		private readonly IList<SymbolItemViewController> symbolItemsViewControllers;
		private readonly BacktestingEnvironment backtestingEnvironment;
		#endregion Fields
		
		public BacktestingEnvironmentViewController(IHtmlBindable bindedObject, BacktestingEnvironment backtestingEnvironment)
			: base(bindedObject, "backtesting_environment")
		{
			this.backtestingEnvironment = backtestingEnvironment;
			symbolItemsViewControllers = new List<SymbolItemViewController>();
		}
		
		/// <summary>
		/// Reads the checkbox created in OnInitialize, so it can only run after Initialize.
		/// </summary>
		public void Localize()
		{
			useQuoteGenDateTimeViewController.Label = loc._("Start replaying from");
		}

		protected override void OnInitialize()
		{
			base.OnInitialize();
			fromDateTimeViewController = new DateTimeViewController(BindedObject, "fromDateTime");
			fromDateTimeViewController.Initialize();
			fromDateTimeViewController.ValueChanged += FromTimeViewController_ValueChanged;

			toDateTimeViewController = new DateTimeViewController(BindedObject, "toDateTime");
			toDateTimeViewController.Initialize();
			toDateTimeViewController.ValueChanged += ToTimeViewController_ValueChanged;

			useQuoteGenDateTimeViewController = new CheckBoxViewController(BindedObject, "use_quote_generation_start");
			useQuoteGenDateTimeViewController.Initialize();
			useQuoteGenDateTimeViewController.ValueChanged += UseQuoteGenDateTimeViewController_ValueChanged;

			quoteGenDateTimeViewController = new DateTimeViewController(BindedObject, "quote_generation_start");
			quoteGenDateTimeViewController.Initialize();
			quoteGenDateTimeViewController.ValueChanged += QuoteGenDateTimeViewController_ValueChanged;

			settingsButtonController = new ButtonViewController(BindedObject, "environment_settings");
			settingsButtonController.Initialize();
			settingsButtonController.Click += SettingsButtonController_Click;

			addSymbolViewController = new ButtonViewController(BindedObject, "add_symbol_to_enviroment");
			addSymbolViewController.Initialize();
			addSymbolViewController.Click += AddSymbolViewController_Click;
		}

		protected override void OnPopulate()
		{
			base.OnPopulate();
			fromDateTimeViewController.Populate();
			fromDateTimeViewController.SelectedDate = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(backtestingEnvironment.From);

			toDateTimeViewController.Populate();
			toDateTimeViewController.SelectedDate = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(backtestingEnvironment.To);

			useQuoteGenDateTimeViewController.Populate();
			useQuoteGenDateTimeViewController.Checked = backtestingEnvironment.UseSepareteQuoteGenerationStartDateTime;

			quoteGenDateTimeViewController.Populate();
			// The quote-generation date picker can be edited only while the checkbox is on, but
			// its date is loaded from the model either way.
			quoteGenDateTimeViewController.Enabled = backtestingEnvironment.UseSepareteQuoteGenerationStartDateTime;
			quoteGenDateTimeViewController.SelectedDate = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(backtestingEnvironment.QuoteGenerationStartDateTime);

			PopulateSymbolControllers();
			addSymbolViewController.Populate();
		}

		/// <summary>
		/// The order matters: old rows are unsubscribed and disposed first, then the wrapper's HTML
		/// is emptied so new rows are not appended after stale markup, then one row is created for
		/// each model symbol item, in model order.
		/// </summary>
		private void PopulateSymbolControllers()
		{
			ClearSymbolControllers();
			BindedObject.UpdateHtml(HTML_ID_SYMBOLS_WRAPPER, HtmlAction.SetInnerHtml, "");
			foreach (var symbolitem in backtestingEnvironment.SymbolItems)
				AddSymbolController(symbolitem as SymboltemMarketReplay);
		}

		private void ClearSymbolControllers()
		{
			foreach (var controller in symbolItemsViewControllers)
			{
				controller.RemoveSymbolItem -= Controller_RemoveSymbolItem;
				controller.RequestSettingsForSymbolItem -= Controller_RequestSettingsForSymbolItem;

				controller.Dispose();
			}

			symbolItemsViewControllers.Clear();
		}

		/// <summary>
		/// Initializes, wires and populates a row that renders into the symbols wrapper, then
		/// tracks it for later cleanup; the callers shown do not use the returned controller.
		/// </summary>
		private SymbolItemViewController AddSymbolController(SymboltemMarketReplay symbolItem)
		{
			var controller = new SymbolItemViewController(BindedObject, HTML_ID_SYMBOLS_WRAPPER, symbolItem);
			controller.Initialize();
			controller.RemoveSymbolItem += Controller_RemoveSymbolItem;
			controller.RequestSettingsForSymbolItem += Controller_RequestSettingsForSymbolItem;

			controller.Populate();
			symbolItemsViewControllers.Add(controller);
			return controller;
		}

		/// <summary>
		/// Converts the picked local date back to UTC before storing it, the reverse of the
		/// conversion done in OnPopulate.
		/// </summary>
		private void FromTimeViewController_ValueChanged(ViewController viewController) => backtestingEnvironment.From = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(fromDateTimeViewController.SelectedDate.Value);

		private void ToTimeViewController_ValueChanged(ViewController viewController) => backtestingEnvironment.To = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(toDateTimeViewController.SelectedDate.Value);

		private void UseQuoteGenDateTimeViewController_ValueChanged(ViewController viewController)
		{
			// Keeps the model flag and the date picker's enabled state in step with the checkbox.
			backtestingEnvironment.UseSepareteQuoteGenerationStartDateTime = useQuoteGenDateTimeViewController.Checked;
			quoteGenDateTimeViewController.Enabled = backtestingEnvironment.UseSepareteQuoteGenerationStartDateTime;
		}

		private void QuoteGenDateTimeViewController_ValueChanged(ViewController viewController) => backtestingEnvironment.QuoteGenerationStartDateTime = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(quoteGenDateTimeViewController.SelectedDate.Value);

		private void SettingsButtonController_Click(object sender, EventArgs e) => OpenSettingsScreen();

		/// <summary>
		/// Opens the settings plugin on the environment itself. defaultGroup is passed as the
		/// PARAMETER value and is null for the general settings button, and Marker is set to this
		/// panel's element id.
		/// </summary>
		private void OpenSettingsScreen(string defaultGroup = null)
		{
			var parameters = new PluginParameters("ICUSTOMIZABLE", backtestingEnvironment).Add("TITLE", "Backtesting environment settings").Add("PARAMETER", defaultGroup);

			TradingPlatform.PresentationLayer.Plugins.Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = "SettingsScreenPlugin",
				Marker = ElementId,
				Parameters = parameters
			});
		}

		/// <summary>
		/// Removes the item from the model and rebuilds every row rather than removing a single
		/// one, so the rows keep matching SymbolItems.
		/// </summary>
		private void Controller_RemoveSymbolItem(SymbolItem obj)
		{
			backtestingEnvironment.RemoveSymbol(obj);

			PopulateSymbolControllers();
		}
		
		/// <summary>
		/// Builds the group name from the symbol name plus the connection name in brackets; for
		/// example, symbol ABC on connection Conn1 gives "ABC (Conn1)". If the connection lookup
		/// yields null, the ?. makes that part null and the text becomes "ABC ()".
		/// </summary>
		private void Controller_RequestSettingsForSymbolItem(SymbolItem obj) => OpenSettingsScreen(obj.Symbol.Name + " (" + Core.Instance.Connections[obj.Symbol.ConnectionId]?.Name + ")");
		
		/// <summary>
		/// Adding only appends a row for the new model item and leaves the existing rows in place.
		/// </summary>
		private void AddSymbolViewController_Click(object sender, EventArgs e)
		{
			var newSymbolItem = backtestingEnvironment.AddSymbol();
			AddSymbolController(newSymbolItem as SymboltemMarketReplay);
		}
	}
}

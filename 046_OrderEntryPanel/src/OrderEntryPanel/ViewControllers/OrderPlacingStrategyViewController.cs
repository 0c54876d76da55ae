/*
 * Lets the user pick an order placing strategy from a drop-down whose first entry is "None", open
 * the chosen strategy's settings, and open the strategies panel through a link shown only while
 * some created strategy is running. OnPopulate rebuilds the list and restores the previous choice
 * by key. Each selection change runs PopulateSettings, which finds the strategy and wraps its
 * settings, then refreshes the settings button. Script added, updated and deleted events from Core
 * each trigger a full repopulate, and Dispose detaches them.
 */
using System;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.Modules;
using TradingPlatform.BusinessLayer.Modules.PlaceOrderStrategies;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace OrderEntryPanel.ViewControllers;

internal sealed class OrderPlacingStrategyViewController : ViewController
{
	private const string NONE = "None";
	
	/// <summary>
	/// Setting a different strategy also pushes its key to the drop-down, or the "None" text when
	/// null; an unchanged value stops at SetValue and touches nothing.
	/// </summary>
	[Bindable("orderPlacingStrategy")]
	private OrderPlacingStrategyInfo OrderPlacingStrategyInfo
	{
		get => this.orderPlacingStrategyInfo;
		set
		{
			if (!this.SetValue(ref this.orderPlacingStrategyInfo, value)) return;
			this.selector.SetValue(value?.Key.ToString() ?? NONE);
		}
	}
	
	/// <summary>
	/// Holds the object handed to the settings screen; it is null whenever no strategy is selected.
	/// </summary>
	[Bindable("orderPlacingStrategySettingsWrapper")]
	private PlaceOrderSettingsStrategyWrapper StrategySettingsWrapper
	{
		get => this.strategySettingsWrapper;
		set => this.SetValue(ref this.strategySettingsWrapper, value);
	}
	
	private OrderPlacingStrategyInfo orderPlacingStrategyInfo;
	private PlaceOrderSettingsStrategyWrapper strategySettingsWrapper;
	
	private readonly DropDownViewController selector;
	private readonly ButtonViewController settingsButton;
	private readonly LinkViewController openStrategiesManagerLinkViewController;
	
	public OrderPlacingStrategyViewController(IHtmlBindable bindedObject) : base(bindedObject, "place_order_strategy")
	{
		this.selector = new DropDownViewController(this.BindedObject, this.ElementId);
		this.settingsButton = new ButtonViewController(this.BindedObject, "place_order_strategy_settings");
		this.openStrategiesManagerLinkViewController = new LinkViewController(this.BindedObject, "open_strategies_manager");
	}
	
	/// <summary>
	/// The link is shown only while at least one created strategy is in the Running state.
	/// </summary>
	public void OnTimerTick()
	{
		this.openStrategiesManagerLinkViewController.Visible = Core.Instance.OrderPlacingStrategies.Created.Any(s => s.State == OrderPlacingStrategyState.Running);
	}
	
	protected override void OnInitialize()
	{
		base.OnInitialize();

		// Core is a long-lived singleton, so these handlers keep this controller reachable until
		// Dispose removes them.
		Core.Instance.OrderPlacingStrategies.ScriptAdded += this.OrderPlacingStrategies_ScriptAdded;
		Core.Instance.OrderPlacingStrategies.ScriptUpdated += this.OrderPlacingStrategies_ScriptUpdated;
		Core.Instance.OrderPlacingStrategies.ScriptDeleted += this.OrderPlacingStrategies_ScriptDeleted;

		this.selector.Initialize();
		this.selector.ValueChanged += this.Selector_ValueChanged;
		
		this.settingsButton.Initialize();
		this.settingsButton.Click += this.SettingsButton_Click;
		
		this.openStrategiesManagerLinkViewController.Initialize(); 
		this.openStrategiesManagerLinkViewController.Click += this.OpenStrategiesManagerLinkViewController_Click; 
		
		this.UpdateSettingsBtnEnability();
	}
	
	protected override void OnPopulate()
	{
		base.OnPopulate();

		// Each strategy becomes an item keyed by its Key text; a non-empty ObsoleteText adds a
		// suffix, so a strategy named Scalper shows as "Scalper (obsolete)".
		var items = Core.Instance.OrderPlacingStrategies.All
			.Select( x => new ComboItem(string.IsNullOrEmpty(x.ObsoleteText) ? x.Name : x.Name + " (obsolete)", x.Key.ToString()))
			.ToList();
		
		// The "None" entry has a null value and always sits at index 0, so First() below selects
		// it.
		items.Insert(0, new ComboItem(NONE, null));

		this.selector.Populate();
		this.selector.Items = items;

		// Finds the previously selected key in the new list; the null-valued "None" entry is
		// skipped, so a prior "None" choice and a removed strategy both reach the else branch.
		ComboItem value = items.FirstOrDefault(x => x.Value != null && x.Value.CompareTo(this.selector.SelectedItem?.Value) == 0);

		if (value != null)
		{
			this.selector.SelectedItem = value;
			this.UpdateSettingsBtnEnability();
			this.PopulateSettings();
		}
		else
		{
			// Falls back to "None"; unlike the matched branch, settings and button state are not
			// refreshed here.
			this.selector.SelectedItem = items.First();
		}
		
		this.openStrategiesManagerLinkViewController.Populate();
	}

	public override void Dispose()
	{
		Core.Instance.OrderPlacingStrategies.ScriptAdded -= this.OrderPlacingStrategies_ScriptAdded;
		Core.Instance.OrderPlacingStrategies.ScriptUpdated -= this.OrderPlacingStrategies_ScriptUpdated;
		Core.Instance.OrderPlacingStrategies.ScriptDeleted -= this.OrderPlacingStrategies_ScriptDeleted;

		this.selector.ValueChanged -= this.Selector_ValueChanged;
		this.settingsButton.Click -= this.SettingsButton_Click;
		this.openStrategiesManagerLinkViewController.Click -= this.OpenStrategiesManagerLinkViewController_Click;
		base.Dispose();
	}
	
	/// <summary>
	/// The settings button needs both this controller enabled and a strategy selected, so it goes
	/// through UpdateSettingsBtnEnability instead of copying Enabled.
	/// </summary>
	protected override void UpdateEnability()
	{
		this.selector.Enabled = this.Enabled;
		this.UpdateSettingsBtnEnability();
		this.openStrategiesManagerLinkViewController.Enabled = this.Enabled;
	}
	
	private void OrderPlacingStrategies_ScriptAdded(ScriptInfo scriptInfo, ScriptInfoEventArgs e)
	{
		this.Populate();
	}

	private void OrderPlacingStrategies_ScriptUpdated(ScriptInfo scriptInfo, ScriptInfoEventArgs e)
	{
		this.Populate();
	}

	private void OrderPlacingStrategies_ScriptDeleted(ScriptInfo scriptInfo, ScriptInfoEventArgs e)
	{
		this.Populate();
	}

	/// <summary>
	/// PopulateSettings runs first because the button's enabled state depends on the
	/// OrderPlacingStrategyInfo it assigns.
	/// </summary>
	private void Selector_ValueChanged(ViewController viewController)
	{
		this.PopulateSettings();
		this.UpdateSettingsBtnEnability();
	}
	
	private void SettingsButton_Click(object sender, EventArgs e)
	{
		if (this.OrderPlacingStrategyInfo == null) return;

		// The settings screen gets the wrapper as its customizable object and a title such as
		// "Scalper settings".
		Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
		{
			Name = "SettingsScreenPlugin",
			Marker = this.ElementId,
			Parameters = new PluginParameters("ICUSTOMIZABLE", this.StrategySettingsWrapper)
				.Add("TITLE", this.OrderPlacingStrategyInfo.Name + " settings"),
		});
	}

	private void OpenStrategiesManagerLinkViewController_Click(object sender, EventArgs e)
	{
		Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
		{
			Name = "OrderPlacingStrategiesPanel", 
		});
	}
	
 	private void PopulateSettings()
    {
        // For the "None" item the key is null; no strategy's Key.ToString() matches it, so both
        // properties below become null.
        var key = this.selector.SelectedItem.Value as string;

		this.OrderPlacingStrategyInfo = Core.Instance.OrderPlacingStrategies.All.FirstOrDefault(s => s.Key.ToString() == key);
		this.StrategySettingsWrapper = this.OrderPlacingStrategyInfo == null ? null : new PlaceOrderSettingsStrategyWrapper(this.OrderPlacingStrategyInfo);
	}

    private void UpdateSettingsBtnEnability()
    {
        this.settingsButton.Enabled = this.Enabled && this.OrderPlacingStrategyInfo != null;
    }
}

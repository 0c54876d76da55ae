/*
 * Manages the settings of the power-trades chart renderer: five per-type item settings built in a
 * fixed order, a displayed DOM level count, bid/ask colors and a view mode. The Settings getter
 * merges every item's settings with the visual settings. The setter hands the incoming list to
 * every item, then applies the level count, colors and view mode, and raises change events
 * afterwards. The constructor builds the items and resets defaults, and Initialize is a separate
 * call that initializes each item. Theme changes and Dispose are forwarded to every item.
 */
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis;
namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades;

public class PowerTradesSettingsManager : IThemeChanged, IPowerTradesRendererSettingsSet, ICustomizable, IDisposable, IMarketDepthPanelSettingsSet
{
    /// <summary>
    /// Passed to each item settings object and to the visibility command that PowerTradesEnabled
    /// reads.
    /// </summary>
    protected readonly Chart Chart;

    private PowerTradesViewMode viewMode;

    #region Events

    /// <summary>
    /// Raised by the Settings setter after a level-count item has been applied.
    /// </summary>
    public event Action OnMarketDepthSettingsChanged;

    /// <summary>
    /// Raised after a color pair is applied in the Settings setter, and at the end of
    /// OnThemeChanged.
    /// </summary>
    public event Action OnMarketDepthVisualSettingsChanged;

    public event Action OnMarketDepthVisibilityChanged;

    /// <summary>
    /// Raised only when ViewMode is assigned a value different from the current one.
    /// </summary>
    public event Action<PowerTradesViewMode> OnViewModeChanged;

    #endregion

    #region Properties

    public int Level2LevelsCount { get; private set; }

    /// <summary>
    /// Asks a visibility command built for the Buy_Imbalance type whether it is active. It returns
    /// false when there is no chart, and it logs any exception and also returns false.
    /// </summary>
    public virtual bool PowerTradesEnabled
    {
        get
        {
            try
            {
                if(Chart != null)
                    return new SetPowerTradesVisibilityChartCommand(Chart,
                        PowerTradesType.Buy_Imbalance.GetHashCode()).IsActive;
            }
            catch(Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }

            return false;
        }
    }

    public PowerTradesViewMode ViewMode
    {
        get => viewMode;
        set
        {
            // Assigning the same mode again raises no event, so a settings apply that leaves the
            // mode unchanged stays silent.
            if(viewMode == value)
                return;
            viewMode = value;
            OnViewModeChanged?.Invoke(value);
        }
    }

    public Color AskColor { get; private set; }

    public Color BidColor { get; private set; }

    public IList<PowerTradesRendererItemSettings> ItemsSettings { get; private set; }

    #endregion

    internal PowerTradesSettingsManager(Chart chart)
    {
        Chart = chart;

        // No handler can be attached inside the constructor, so this only sets the field.
        ViewMode = PowerTradesViewMode.Full;
        // The order of this list sets the order of the item settings in GetPowerTradesSettings and
        // in Settings.
        ItemsSettings = new List<PowerTradesRendererItemSettings>
        {
            new(Chart, PowerTradesType.Buy_Imbalance.GetHashCode(), DisplayType.Buy_Imbalance_Name, DisplayType.Buy_Imbalance_Description),
            new(Chart, PowerTradesType.Delta_Imbalance.GetHashCode(), DisplayType.Delta_Imbalance_Name, DisplayType.Delta_Imbalance_Description),
            new(Chart, PowerTradesType.Sell_Imbalance.GetHashCode(), DisplayType.Sell_Imbalance_Name, DisplayType.Sell_Imbalance_Description),
            new(Chart, PowerTradesType.DomPointer.GetHashCode(), DisplayType.DomPointer_Name, DisplayType.DomPointer_Description),
            new(Chart, PowerTradesType.CumDelta.GetHashCode(), DisplayType.CumDelta_Name, DisplayType.CumDelta_Description)
        };

        // Has to come after the list is built, because the reset iterates ItemsSettings.
        ResetSettingsToDefault();
    }

    public void Initialize()
    {
        foreach(var rendererItemSettings in ItemsSettings)
            rendererItemSettings.Initialize();
    }

    #region SettingsEvents

    /// <summary>
    /// The level count appears in GetVisualSettings but is removed from this list, yet the setter
    /// still applies it when a caller supplies it.
    /// </summary>
    public virtual IList<SettingItem> Settings
    {
        get
        {
            List<SettingItem> items =  [];

            items.AddRange(GetPowerTradesSettings());

            // Wraps the visual items in a holder keyed by name so one item can be removed by its
            // name.
            SettingsHolder visualSettings = new(GetVisualSettings());
            visualSettings.Remove(DisplayType.Level2LevelsCount_Name);

            items.AddRange(visualSettings.Values.ToArray());

            return items;
        }
        set
        {
            // The flags defer the events until every item has been applied, so each event fires at
            // most once per apply and listeners see the complete state.
            bool applySettings = false;
            bool applyColoringSettings = false;

            // Every item receives the whole list and picks out its own entries.
            foreach(var rendererItemSettings in ItemsSettings)
                rendererItemSettings.Settings = value;

            value.GetItemByName(DisplayType.Level2LevelsCount_Name).Cast<SettingItemInteger>().Execute(x =>
            {
                Level2LevelsCount = (int)x.Value;
                applySettings = true;
            });

            value.GetItemByName(DisplayType.PowerTradesColor_Name).Cast<SettingItemPairColor>().Execute(x =>
            {
                var colors = (PairColor)x.Value;
                BidColor = colors.Color1;
                AskColor = colors.Color2;
                applyColoringSettings = true;
            });

            value.GetItemByName(DisplayType.PowerTradesViewMode_Name).Cast<SettingItemSelectorLocalized>().Execute(x =>
            {
                // The selector value is cast straight to the enum, so it round-trips with the
                // getter only while Full, TableResult, MarketDepth and None have the underlying
                // values 0 to 3 used there.
                ViewMode = (PowerTradesViewMode)((SelectItem)x.Value).Value;
            });

            if(applySettings)
                OnMarketDepthSettingsChanged?.Invoke();

            if(applyColoringSettings)
                OnMarketDepthVisualSettingsChanged?.Invoke();
        }
    }

    public IList<SettingItem> GetPowerTradesSettings()
    {
        List<SettingItem> result = [];

        foreach(var rendererItemSettings in ItemsSettings)
            result.AddRange(rendererItemSettings.Settings);

        return result;
    }

    /// <summary>
    /// Returns base collection of settings
    /// Use <see cref="GetSettingsAndApplyVisualGroup"/> method to get settings with <see cref="SettingItemVisualGroup"/> applied
    /// </summary>
    public IList<SettingItem> GetVisualSettings()
    {
        // One group instance is shared by the view-mode and color items so they share a separator
        // group.
        var separatorGroup = new SettingItemSeparatorGroup(string.Empty, 30);

        return
        [
            ..VisualGroup(),
            new SettingItemSelectorLocalized(
                DisplayType.PowerTradesViewMode_Name,
                new(PowerTradesViewMode.Full.GetDescription(), (int)ViewMode),
                new List<SelectItem>
                {
                    new(PowerTradesViewMode.Full.GetDescription().Localized(),0),
                    new(PowerTradesViewMode.TableResult.GetDescription().Localized(),1),
                    new(PowerTradesViewMode.MarketDepth.GetDescription().Localized(),2),
                    new(PowerTradesViewMode.None.GetDescription().Localized(),3)
                })
            {
                Text = "View Mode".Localized(),
                SeparatorGroup = separatorGroup,
            },
            new SettingItemPairColor(
                DisplayType.PowerTradesColor_Name,
                new(BidColor, AskColor,
                    "Bid Color".Localized(),
                    "Ask Color".Localized()))
            {
                Text = "Colors".Localized(),
                SeparatorGroup = separatorGroup
            }
        ];
    }

    private IList<SettingItem> VisualGroup()
    {
        return new List<SettingItem>
        {
            new SettingItemInteger(DisplayType.Level2LevelsCount_Name, Level2LevelsCount)
            {
                Text = "Displayed DOM Levels".Localized(), Minimum = 1, ValueChangingBehavior = SettingItemValueChangingBehavior.OnNextEvent
            }
        };
    }

    #region ApplyVisualSettings

    /// <summary>
    /// Reads Settings once, which builds a fresh list, and tags it in place. A null group returns
    /// the list untagged. A top-level group item gets a new visual group built from its own name
    /// and the given group, which is then applied to its leaves.
    /// </summary>
    public IList<SettingItem> GetSettingsAndApplyVisualGroup(SettingItemVisualGroup visualGroup)
    {
        var settings = Settings;

        if(visualGroup is null)
            return settings;

        foreach(var item in settings)
            if(item is SettingItemGroup)
                ApplyVisualGroup(item, new(item.Name, 0, visualGroup));
            else
                ApplyVisualGroup(item, visualGroup);

        return settings;
    }

    /// <summary>
    /// Recurses into group items, so only leaf items receive VisualGroup, and nested groups pass
    /// the same visual group down unchanged.
    /// </summary>
    private void ApplyVisualGroup(SettingItem item, SettingItemVisualGroup visualGroup)
    {
        if(item is null || visualGroup is null)
            return;

        if(item is SettingItemGroup group)
        {
            foreach(var innerItem in (IList<SettingItem>)group.Value)
                ApplyVisualGroup(innerItem, visualGroup);
        }
        else
        {
            item.VisualGroup = visualGroup;
        }
    }

    #endregion

    #endregion

    #region IThemeChanged Members

    /// <summary>
    /// Sell maps to ask and buy to bid. The items are refreshed before the event so listeners see
    /// the new colors.
    /// </summary>
    public void OnThemeChanged()
    {
        AskColor = Application.Instance.Themes.SelectedTheme.SellColor;
        BidColor = Application.Instance.Themes.SelectedTheme.BuyColor;
        // Refresh items color settings to new theme colors
        foreach(var itemSettings in ItemsSettings)
            itemSettings.OnThemeChanged();
        OnMarketDepthVisualSettingsChanged?.Invoke();
    }
    #endregion

    /// <summary>
    /// Only the level count (10) and the items are reset, while the colors and view mode keep their
    /// values.
    /// </summary>
    internal void ResetSettingsToDefault()
    {
        Level2LevelsCount = 10;

        foreach(var rendererItemSettings in ItemsSettings)
            rendererItemSettings.ResetSettingsToDefault();
    }

    public void Dispose()
    {
        foreach(var rendererItemSettings in ItemsSettings)
            rendererItemSettings.Dispose();
    }
}

/*
 * Implements a plugin window where the user picks a chart aggregation type, edits its settings and
 * a date range, and then applies the result or saves it as a favorite. Populate loads the dropdown
 * from the caller's TimeFrameParameters. Dropdown, settings and favorite events all go through
 * SelectedAggregationInfo, which rebuilds the settings panel on each assignment. Apply, or
 * clicking a favorite while settings are hidden, hands a Clone() result and the range to the
 * caller's callback and closes the window. Favorites and the show-settings flag are static, so
 * every open instance shares them, and GeneralSettings reads and restores them.
 */
using ChartPanel.AdditionalScreens;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace ChartPanel.AdditionalScreens;

public class TimeFrameScreen : Plugin, ILocalizable
{
    public static PluginInfo GetInfo()
    {
        return new PluginInfo
        {
            Name = "TimeFrameScreen",
            TemplateName = "layoutTimeSelector.html",
            FolderName = "ChartPanel",
            WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
            {
                WindowBehavior = NativeWindowBehavior.OnlyOneInstance,
                CachingBehavior = CachingBehavior.OnlyWindow,
                WindowDefaultPositionType = NativeWindowDefaultPositionType.AtCenterWindowsParent,
                ShowInTaskbar = false
            }
        };
    }

    public override Size DefaultSize => new Size(370, 310);

    /// <summary>
    /// Persisted form of the shared static state: a ShowSettings flag plus one group per favorite,
    /// named after the aggregation's Name and holding its settings followed by a "DefaultRange"
    /// selector.
    /// </summary>
    public static IList<SettingItem> GeneralSettings
    {
        get
        {
            var settings = new List<SettingItem> 
            { 
                new SettingItemBoolean(nameof(ShowSettings), ShowSettings) 
            };

            foreach (var pair in aggregationDefaultRanges)
            {
                var innerSettings = pair.Key.Settings.ToList();
                // The range is appended after the aggregation's own settings, so the setter finds
                // it by the name "DefaultRange" rather than by position.
                innerSettings.Add(new SettingItemRangeSelector("DefaultRange", pair.Value));

                settings.Add(new SettingItemGroup(pair.Key.Name, innerSettings));
            }

            return settings;
        }
        set
        {
            // We need to clear this dictionary beacouse it contains descibed settings inside key (HistoryAggregation)
            // meaning that all the default ranges changes in a chart panel will not save
            aggregationDefaultRanges.Clear();

            // Assigning ShowSettings raises ShowSettingsChanged, so open windows update their
            // settings panel during a restore.
            if (value.GetItemByName(nameof(ShowSettings)) is SettingItemBoolean showSettingItem)
                ShowSettings = (bool)showSettingItem.Value;

            foreach (var item in value)
            {
                if (item is not SettingItemGroup settingItemGroup)
                    continue;

                // Groups are matched to registered aggregations by Name; a group whose name is not
                // registered is dropped.
                var aggregation = Core.Instance.HistoryAggregations.All
                    .FirstOrDefault(x => x.Name == settingItemGroup.Name);
                if (aggregation is null)
                    continue;

                var innerSettings = settingItemGroup.Value as IList<SettingItem>;
                var resultAggregation = aggregation.Clone() as HistoryAggregation;
                resultAggregation.Settings = innerSettings;

                if (innerSettings.GetItemByName("DefaultRange") is SettingItemRangeSelector setting)
                    aggregationDefaultRanges[resultAggregation] = setting.Value as DateTimeRange;
                else
                    aggregationDefaultRanges[resultAggregation] = GetDefaultRange(resultAggregation);
            }
        }
    }

    /// <summary>
    /// Element ids and a CSS class used in the window's HTML template via
    /// Window.Browser.UpdateHtml.
    /// </summary>
    private const string SETTINGS_PANEL_ID = "panel";
    private const string FAVORITE_BTN_ID = "favorite";
    private const string HIDE_BODY_CSS_CLASS = "hideBody";
    private const string ID_NO_SELECT = "noSelect";
    private const string FAVORITE_TEXT = "FavoritesText";


    /// <summary>
    /// Favorites shared by all instances, with each favorite aggregation mapped to its saved range;
    /// GeneralSettings saves and restores this dictionary.
    /// </summary>
    private static readonly Dictionary<HistoryAggregation, DateTimeRange> aggregationDefaultRanges = new Dictionary<HistoryAggregation, DateTimeRange>();
    private static bool showSettings = true;

    private HistoryAggregation selectedAggregationInfo;
    private Action<HistoryAggregation, DateTimeRange> callback;
    /// <summary>
    /// Kept when the aggregation type changes; PopulateCurrentAggregationInfo fills it only while
    /// it is null.
    /// </summary>
    private DateTimeRange selectedRange;
    private SettingItemContainerViewController settingsContainer;
    private DropDownViewController typeController;
    private ButtonViewController favoriteButtonController;
    private ButtonViewController cancelButtonController;
    private ButtonViewController applyButtonController;
    private List<FavoriteAggregationViewController> favoriteControllers;
    private ButtonViewController tfSettingButtonViewController;

    private HistoryAggregation SelectedAggregationInfo
    {
        get
        {
            return selectedAggregationInfo;
        }
        // Each non-null assignment rebuilds the settings panel for the new aggregation, so callers
        // set this instead of the field whenever the editor must refresh.
        set
        {
            selectedAggregationInfo = value;
            if (value == null)
                return;
            PopulateCurrentAggregationInfo(value);
        }
    }

    /// <summary>
    /// Static so that toggling the settings button in one window updates every subscribed instance;
    /// each instance subscribes in Initialize and unsubscribes in Dispose.
    /// </summary>
    private static event Action ShowSettingsChanged;
    private static bool ShowSettings
    {
        get
        {
            return showSettings;
        }
        set
        {
            showSettings = value;
            ShowSettingsChanged?.Invoke();
        }
    }

    /// <summary>
    /// Creates and wires every view controller; Populate and Localize use them, so this must run
    /// first.
    /// </summary>
    public override void Initialize()
    {
        base.Initialize();

        favoriteControllers = new List<FavoriteAggregationViewController>();

        settingsContainer = new SettingItemColumnsContainerViewController(Window.Browser, "settings-container");
        settingsContainer.ValueChanged += SettingsContainer_ValueChanged;

        typeController = new DropDownViewController(Window.Browser, "type-selector");
        typeController.Initialize();
        typeController.ValueChanged += TypeController_ValueChanged;

        favoriteButtonController = new ButtonViewController(Window.Browser, FAVORITE_BTN_ID);
        favoriteButtonController.Initialize();
        favoriteButtonController.Click += FavoriteController_Click;

        cancelButtonController = new ButtonViewController(Window.Browser, "cancel");
        cancelButtonController.Initialize();
        cancelButtonController.Click += CancelController_Click;

        applyButtonController = new ButtonViewController(Window.Browser, "apply");
        applyButtonController.Initialize();
        applyButtonController.Click += ApplyButtonController_Click;

        tfSettingButtonViewController = new ButtonViewController(Window.Browser, "tf_settings")
        {
            Behavior = ButtonViewControllerBehavior.Checkbox
        };
        tfSettingButtonViewController.Initialize();
        tfSettingButtonViewController.Click += TfSettingButtonViewController_Click;
        // Checked is set to true and then immediately synced to the shared ShowSettings value by
        // SetSettingsVisibility.
        tfSettingButtonViewController.Checked = true;
        // The handler is bound to this instance, and Dispose unsubscribes it.
        ShowSettingsChanged += OnShowSettingsChanged;
        SetSettingsVisibility(ShowSettings);
    }

    public override void Populate(PluginParameters args = null)
    {
        base.Populate(args);

        object parameter = args?.GetParam("PARAMETER");

        // Without a TimeFrameParameters entry under "PARAMETER", the dropdown stays empty,
        // callback stays null and Apply only closes the window.
        if (parameter is not TimeFrameParameters parameters)
            return;

        callback = parameters.OnSelectedValueCallback;
        selectedRange = parameters.Range;

        var items = new List<ComboItem>();

        // The call order fixes the dropdown order. Names that are not registered in
        // Core.Instance.HistoryAggregations are skipped.
        TryAddComboItem(items, "Tick", parameters.Aggregation);
        TryAddComboItem(items, "Tick bars", parameters.Aggregation);
        TryAddComboItem(items, "Aggregated ticks (Last)", parameters.Aggregation);
        TryAddComboItem(items, "Time", parameters.Aggregation);
        TryAddComboItem(items, "Heikin Ashi", parameters.Aggregation);
        TryAddComboItem(items, "Range bars", parameters.Aggregation);
        TryAddComboItem(items, "Renko", parameters.Aggregation);
        TryAddComboItem(items, "Line Break", parameters.Aggregation);
        TryAddComboItem(items, "Kagi", parameters.Aggregation);
        TryAddComboItem(items, "Points & Figures", parameters.Aggregation);
        TryAddComboItem(items, "Volume", parameters.Aggregation);
        TryAddComboItem(items, "Reversal", parameters.Aggregation);
        TryAddComboItem(items, "Delta bars", parameters.Aggregation);
        TryAddComboItem(items, "Price changes count bars", parameters.Aggregation);

        // This entry is offered only when both licence rules are present.
        if (Core.Instance.Licences.GetLicenceRuleItem("ALLINONE_PACKAGE") != null && Core.Instance.Licences.GetLicenceRuleItem("ZALVIVANBARS_PACKAGE") != null)
        {
            TryAddComboItem(items, "Zalvivan bars", parameters.Aggregation);
        }

        typeController.Items = items;

        if (parameters.Aggregation != null)
        {
            // Assigning the property before SelectedItem fills the settings panel from the
            // caller's aggregation and range.
            SelectedAggregationInfo = parameters.Aggregation.Clone() as HistoryAggregation; ;
            // The matching entry is found with CompareTo == 0. If none matches, SelectedItem
            // becomes null.
            typeController.SelectedItem = items.FirstOrDefault(i => i.Value.CompareTo(parameters.Aggregation) == 0);
        }
        else
        {
            typeController.SelectedItem = items.FirstOrDefault();
        }

        PopulateFavotiteAggregations();

        Localize();
    }

    /// <summary>
    /// Rebuilds every favorite control from the shared dictionary, in the order set by
    /// HistoryAggregationWithRange's own comparison.
    /// </summary>
    private void PopulateFavotiteAggregations()
    {
        ClearFavoriteControllers();

        List<HistoryAggregationWithRange> values = aggregationDefaultRanges.Select(x => new HistoryAggregationWithRange
        {
            HistoryAggregation = x.Key,
            DateTimeRange = x.Value
        }).ToList();

        values.Sort();

        foreach (var item in values)
        {
            var controller = new FavoriteAggregationViewController
                (item.HistoryAggregation, item.DateTimeRange, Window.Browser, FAVORITE_BTN_ID);

            controller.Initialize();
            controller.Populate();
            controller.DeleteAggregationEvent += Controller_OnDeleteAggregation;
            controller.AggregationClickEvent += Controller_OnAggregationClick;

            favoriteControllers.Add(controller);
        }

        UpdateNoSelectVisibility();
    }

    /// <summary>
    /// Empties the HTML container and disposes the old controllers, so stale markup and event
    /// handlers are not left behind when the list is rebuilt.
    /// </summary>
    private void ClearFavoriteControllers()
    {
        Window.Browser.UpdateHtml("groups_container", HtmlAction.InnerHtml, string.Empty);

        if (favoriteControllers is not null)
        {
            foreach (var item in favoriteControllers)
                item.Dispose();
            favoriteControllers.Clear();
        }
    }

    public override void Localize()
    {
        base.Localize();

        settingsContainer.Localize();

        favoriteButtonController.Tooltip = loc._("Add to favorites");
        tfSettingButtonViewController.Tooltip = loc._("Show aggregation settings");

        typeController.Localize(PluginInfo.FolderName);
        typeController.Tooltip = loc._("Change aggregation type");

        Window.Browser.UpdateHtml(FAVORITE_TEXT, HtmlAction.InnerHtml, loc._("Favorites"));

        applyButtonController.Text = loc._("Apply");
        cancelButtonController.Text = loc._("Cancel");
    }

    public override void Dispose()
    {
        ShowSettingsChanged -= OnShowSettingsChanged;
        settingsContainer?.Dispose();
        favoriteButtonController.Dispose();
        cancelButtonController?.Dispose();
        if (favoriteControllers is not null)
        {
            foreach (var item in favoriteControllers)
                item.Dispose();
            favoriteControllers.Clear();
        }

        base.Dispose();
    }

    private void SettingsContainer_ValueChanged(ViewController viewController)
    {
        if (viewController is not SettingItemViewController controller)
            return;

        // Any edit means the editor may no longer match a favorite, so every favorite highlight is
        // cleared.
        FocusFavoriteAggregation(null);

        // "DefaultPeriod" is the range selector added in PopulateCurrentAggregationInfo; its
        // SelectItem wraps a DateTimeRange. Other items change the aggregation instead.
        if (controller.SettingItem.Name.Equals("DefaultPeriod"))
            selectedRange = (DateTimeRange)((SelectItem)controller.SettingItem.Value).Value;
        else {
            // Replaces Settings with a one-item list holding only the edited setting.
            SelectedAggregationInfo.Settings = new List<SettingItem> 
            { 
                controller.SettingItem  
            };
        }
    }

    private static void TryAddComboItem(List<ComboItem> items, string aggregationName, HistoryAggregation currentAggregation)
    {
        var aggregation = Core.Instance.HistoryAggregations[aggregationName];

        if (aggregation is null)
            return;

        // For the caller's current type, the caller's instance is used instead of the registry's,
        // so its settings carry into the dropdown value.
        if (aggregation.Name == currentAggregation?.Name)
            aggregation = currentAggregation;

        items.Add(new ComboItem(aggregation.Title, aggregation));
    }

    private void PopulateCurrentAggregationInfo(HistoryAggregation info)
    {
        if (selectedRange is null)
            selectedRange = GetDefaultRange(info);

        // Range choices come from the chart model's allowed-ranges cache; each key becomes the
        // display text and each value the selectable range.
        var values = ChartMvcModel.GetAllowedRangesCache()
            .Select(r => new SelectItem(r.Key, r.Value))
            .ToList();

        var settings = new List<SettingItem>(info.Settings) 
        { 
            new SettingItemSelectorLocalized("DefaultPeriod", new SelectItem("", selectedRange), values, 999) 
            { 
                Text = loc._("Range") 
            } 
        };

        // The settings panel shows the aggregation's own settings plus the range selector;
        // Localize runs afterwards to translate the new items.
        settingsContainer.Settings = settings;
        Localize();
    }

    /// <summary>
    /// Removes the favorite and rebuilds the list. Exceptions are logged, not rethrown, so a
    /// failure does not escape the UI event.
    /// </summary>
    private void Controller_OnDeleteAggregation(HistoryAggregation info)
    {
        try
        {
            aggregationDefaultRanges.Remove(info);
            PopulateFavotiteAggregations();
            UpdateNoSelectVisibility();
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }
    }

    /// <summary>
    /// With the settings panel visible, a click loads the favorite into the editor and highlights
    /// it. With the panel hidden, it applies the favorite at once and closes the window.
    /// </summary>
    private void Controller_OnAggregationClick(HistoryAggregation aggregation)
    {
        selectedRange = GetDefaultRange(aggregation);

        if (ShowSettings)
        {
            typeController.SelectedItem = typeController.Items.FirstOrDefault(i => i.Value.CompareTo(aggregation) == 0);
            SelectedAggregationInfo = aggregation.Clone() as HistoryAggregation;
            FocusFavoriteAggregation(aggregation);
        }
        else
            ApplyAggregation(aggregation, selectedRange);
    }

    /// <summary>
    /// Passing null clears every highlight. Otherwise only controllers whose Aggregation is == to
    /// info are marked active.
    /// </summary>
    private void FocusFavoriteAggregation(HistoryAggregation info)
    {
        if (favoriteControllers is null)
            return;

        foreach (var controller in favoriteControllers)
        {
            controller.IsActive = info is not null && controller.Aggregation == info;
        }
    }

    private void TfSettingButtonViewController_Click(object sender, EventArgs e)
    {
        ShowSettings = tfSettingButtonViewController.Checked;
    }

    /// <summary>
    /// Rewrites a time aggregation's period in place into the first unit in Day-to-Millisecond
    /// order that passes the comparison and divides the period's ticks exactly. For example, 120
    /// minutes tested against Hour gives 2.0, so it becomes 2 x Hour. Other aggregation types are
    /// returned untouched.
    /// </summary>
    private HistoryAggregation TimeProcessingAggregator(HistoryAggregation historyAggregation)
    {
        if (historyAggregation is TradingPlatform.BusinessLayer.HistoryAggregationTime hat)
        {
            var period = hat.Period;
            var bp = period.BasePeriod;
            var pm = period.PeriodMultiplier;

            var basePeriodsByPriority = new List<BasePeriod>{
                BasePeriod.Day,
                BasePeriod.Hour,
                BasePeriod.Minute,
                BasePeriod.Second,
                BasePeriod.Millisecond
            };

            foreach (var newBP in basePeriodsByPriority)
            {
                if (newBP > period.BasePeriod && newBP != period.BasePeriod)
                {
                    double newPM = period.Ticks / (double)Period.TicksInBasePeriod(newBP);
                    // A fractional remainder, such as 1.5 hours from a 90-minute period, rejects
                    // the candidate and the loop tries the next smaller unit.
                    if (newPM % 1 == 0)
                    {
                        pm = Convert.ToInt32(period.Ticks / Period.TicksInBasePeriod(newBP));
                        bp = newBP;
                        // Breaking at the first match keeps the largest qualifying unit.
                        break;
                    }
                }
            }

            hat.Period = new Period(bp, pm);
        }

        return historyAggregation;
    }

    private void ApplyButtonController_Click(object sender, EventArgs e)
    {
        // The return value is ignored; the normalization works by changing SelectedAggregationInfo
        // itself.
        TimeProcessingAggregator(SelectedAggregationInfo);
        ApplyAggregation(SelectedAggregationInfo, selectedRange);
    }

    private void TypeController_ValueChanged(ViewController viewController)
    {
        // The editor works on a Clone() result of the dropdown value, not on the dropdown item
        // itself.
        SelectedAggregationInfo = (typeController.SelectedItem.Value as ICloneable)?.Clone() as HistoryAggregation;
    }

    private void CancelController_Click(object sender, EventArgs e)
    {
        Window.Close();
    }

    private void FavoriteController_Click(object sender, EventArgs e)
    {
        // The period is normalized first, so duplicate detection compares equivalent periods in
        // the same form.
        HistoryAggregation current = TimeProcessingAggregator(SelectedAggregationInfo);

        bool containsFAvoriteAggregation = FavoriteAggregationContains(current, selectedRange);

        if (containsFAvoriteAggregation)
        {
            var p = favoriteButtonController.Bounds.Location;

            // The confirmation popup is placed 43 pixels above and 7 to the left of the favorite
            // button; its callback adds the favorite anyway.
            p.Y -= 43;
            p.X -= 7;

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "ConfirmationPopupPlugin",
                Parameters = new PluginParameters()
                    .Add("POSITION", p)
                    .Add("TEXT", loc._("Similar settings already exist. Do you want to add one more?"))
                    .Add("CALLBACK", new Action(() => { AddFavorite(current); })),
            });
        }
        else
            AddFavorite(current);
    }

    /// <summary>
    /// Two aggregations match when CompareTo returns 0 and their settings agree in count and
    /// position by position. Each pair must pass CompareTo when the first value is IComparable, and
    /// Equals in every case that reaches the else branch.
    /// </summary>
    private static bool IsEqualAggregationParameters(HistoryAggregation aggr1, HistoryAggregation aggr2)
    {
        if (aggr1.CompareTo(aggr2) != 0)
            return false;

        var s1 = aggr1.Settings;
        var s2 = aggr2.Settings;

        if (s1.Count != s2.Count)
            return false;
        for (int i = 0; i < s1.Count; i++)
        {
            var item1 = s1[i].Value as IComparable;
            var item2 = s2[i].Value as IComparable;
            if (item1 is not null && item1.CompareTo(item2) != 0)
                return false;
            else if (!s1[i].Value.Equals(s2[i].Value))
                return false;
        }

        return true;
    }


    /// <summary>
    /// A linear scan is used because a match depends on both parameter equality and an equal range,
    /// not on the dictionary's key lookup.
    /// </summary>
    private bool FavoriteAggregationContains(HistoryAggregation current, DateTimeRange selectedRange)
    {
        foreach (var aggreg in aggregationDefaultRanges)
        {
            if (IsEqualAggregationParameters(aggreg.Key, current) &&
                aggreg.Value.Equals(selectedRange))
                return true;
        }

        return false;
    }

    private void AddFavorite(HistoryAggregation current)
    {
        var copyAggregation = current.Clone() as HistoryAggregation;
        // Stores the Clone() result and a new DateTimeRange built from selectedRange, not the
        // objects the editor keeps changing. An existing equal key is overwritten.
        aggregationDefaultRanges[copyAggregation] = new DateTimeRange(selectedRange);
        PopulateFavotiteAggregations();
        UpdateNoSelectVisibility();
    }

    /// <summary>
    /// Toggles the "no favorites" placeholder according to whether any favorite controls exist.
    /// </summary>
    private void UpdateNoSelectVisibility()
    {
        if (favoriteControllers.Any())
        {
            Window.Browser.UpdateHtml(ID_NO_SELECT, HtmlAction.AddStyle, "false");
        }
        else
        {
            Window.Browser.UpdateHtml(ID_NO_SELECT, HtmlAction.AddStyle, "true");
        }
    }

    private void ApplyAggregation(HistoryAggregation aggregation, DateTimeRange defaultRange)
    {
        // The callback gets a Clone() result. If callback is null, the window still closes.
        callback?.Invoke(aggregation.Clone() as HistoryAggregation, defaultRange);
        Window.Close();
    }

    private void OnShowSettingsChanged()
    {
        SetSettingsVisibility(ShowSettings);
    }

    private void SetSettingsVisibility(bool isVisible)
    {
        if (isVisible)
            Window.Browser.UpdateHtml(SETTINGS_PANEL_ID, HtmlAction.RemoveClassName, HIDE_BODY_CSS_CLASS);
        else
            Window.Browser.UpdateHtml(SETTINGS_PANEL_ID, HtmlAction.AddClassName, HIDE_BODY_CSS_CLASS);

        // The checkbox is synced so that a change made in another window is shown here too.
        tfSettingButtonViewController.Checked = isVisible;
    }

    /// <summary>
    /// A saved favorite range takes priority. Otherwise the first cached allowed range whose Period
    /// equals aggregation.DefaultRange is returned. When nothing matches, FirstOrDefault yields a
    /// default pair and the result is null.
    /// </summary>
    private static DateTimeRange GetDefaultRange(HistoryAggregation aggregation)
    {
        if (aggregationDefaultRanges.TryGetValue(aggregation, out var values))
            return values;
        else
            return ChartMvcModel.GetAllowedRangesCache().FirstOrDefault(pair => pair.Value.Period.Equals(aggregation.DefaultRange)).Value;
    }
}

/*
 * A panel plugin that shows one of two widgets, an economic calendar or headlines, inside the
 * window's browser, picked from a drop-down. Initialize takes its colors from the selected theme
 * and builds two drop-downs bound to the browser. Populate then fills their items and renders
 * once. After that, resizes, setting changes, theme changes and drop-down changes only set a
 * shared flag. OnAsyncTimer rebuilds the content when the flag is set and then clears it, so any
 * number of changes between ticks cause a single rebuild.
 */
namespace FinancialJuicePanel;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins;

/// <summary>
/// A <b>PresentationLayer</b> plugin derived from the <see cref="Plugin"/> class outlines the logic for processing the plugin's properties, incoming events, and data.
/// </summary> 
public class FinancialJuicePanel : Plugin
{
    #region Plugin members
    /// <summary>
    /// Default plugin size.
    /// </summary> 
    private const int DEFAULT_HEIGHT = 600;
    private const int DEFAULT_WIDTH = 700;


    /// <summary>
    /// Unique identifier of font color setting.
    /// </summary>
    private const string FONT_COLOR_SETTING_ID = "FontColor";
    /// <summary>
    /// Setting id for the background color; the Settings getter and setter must use the same two
    /// ids or saved values are not read back.
    /// </summary>
    private const string BACK_COLOR_SETTING_ID = "BackColor";

    /// <summary>
    /// Static method that returns general information about the plugin.
    /// </summary>
    /// <returns>Returns a basic info structure for the plugin.</returns>
    public static PluginInfo GetInfo()
    {
        return
            new PluginInfo
            {
                Name = nameof(FinancialJuicePanel),
                Title = loc.key("FinancialJuice™"),
                Group = PluginGroup.Panels,
                ShortName = "FJ",
                AllowSettings = true,
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                { AllowFullScreenButton = false },
                CustomProperties = new Dictionary<string, object>() { { "ALLOW_MANUAL_CREATION", true } },
            };
    }


    /// <summary>
    /// Returns the plugin's default size.
    /// </summary> 
    public override Size DefaultSize
    {
        get
        {
            return new Size(DEFAULT_WIDTH, DEFAULT_HEIGHT);
        }
    }

    /// <summary>
    /// Sent to the calendar script by its enum name, so it starts as "Table".
    /// </summary>
    FinancialJuiceEconomicCalendarWidgetDisplayMode economicCalendarWidgetDisplayMode = FinancialJuiceEconomicCalendarWidgetDisplayMode.Table;
    private DropDownViewController widgetController;
    private DropDownViewController economicCalendarWidgetDisplayModeController;
    /// <summary>
    /// PopulateTable treats any value other than Headlines, including the field's default, as the
    /// economic calendar.
    /// </summary>
    FinancialJuiceWidget widget;
    private Color fontColor;
    private Color backColor;
    /// <summary>
    /// Dirty flag shared by the event handlers and the timer; only OnAsyncTimer clears it, after a
    /// rebuild.
    /// </summary>
    bool isNeedRepopulateTable = false;

    public FinancialJuicePanel()
    {
    }

    public override IList<SettingItem> Settings
    {
        get
        {
            // A new list is built from the current colors on each read; edits come back through
            // the setter.
            return new List<SettingItem>()
              {
                  new SettingItemColor(FONT_COLOR_SETTING_ID, fontColor, 0){Text = "Economic calendar font color"},
                  new SettingItemColor(BACK_COLOR_SETTING_ID, backColor, 0){Text = "Economic calendar background color"}

                  };
        }
        set
        {
            // Each color is applied only if its id is present, so a list holding one id leaves the
            // other color unchanged; the cast assumes the stored value is a Color.
            var settings = new SettingsHolder(value);
            if (settings.TryGetValue(FONT_COLOR_SETTING_ID, out var setting))
            {
                fontColor = (Color)setting.Value;
            }
            if (settings.TryGetValue(BACK_COLOR_SETTING_ID, out var setting1))
            {
                backColor = (Color)setting1.Value;
            }
            // The rebuild is deferred to the next timer tick rather than done here.
            isNeedRepopulateTable = true;
        }
    }

    public override void Initialize()
    {
        base.Initialize();


        // Theme colors act as defaults that the Settings setter can override; OnThemeChanged
        // overwrites both again with theme colors.
        this.fontColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        this.backColor = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;

        // The strings "widget" and "mode" identify the two drop-downs to the browser; each is
        // initialized before its handler is attached.
        widgetController = new DropDownViewController(this.Window.Browser, "widget");
        widgetController.Initialize();
        widgetController.ValueChanged += OnWidgetControllerValueChanged;



        economicCalendarWidgetDisplayModeController = new DropDownViewController(this.Window.Browser, "mode");
        economicCalendarWidgetDisplayModeController.Initialize();
        economicCalendarWidgetDisplayModeController.ValueChanged += OnEconomicCalendarWidgetDisplayModeControllerValueChanged;
        // The mode drop-down starts hidden; UpdateVisible later changes only its Enabled state.
        economicCalendarWidgetDisplayModeController.Visible = false;
    }
    public override void Populate(PluginParameters args = null)
    {
        base.Populate(args);

        var widgets = new List<ComboItem>();
        widgets.Add(new ComboItem("Economic Calendar", FinancialJuiceWidget.EconomicCalendar));
        widgets.Add(new ComboItem("Headlines", FinancialJuiceWidget.Headlines));
        widgetController.Items = widgets;

        widgetController.SelectedItem = widgetController.Items.First();

        var modes = new List<ComboItem>();
        modes.Add(new ComboItem("Standard", FinancialJuiceEconomicCalendarWidgetDisplayMode.Standard));
        modes.Add(new ComboItem("Table", FinancialJuiceEconomicCalendarWidgetDisplayMode.Table));
        economicCalendarWidgetDisplayModeController.Items = modes;

        economicCalendarWidgetDisplayModeController.SelectedItem = economicCalendarWidgetDisplayModeController.Items.First();


        this.Window.Resize += Window_OnResize;
        // The first render runs directly, so content appears without waiting for a timer tick.
        this.PopulateTable();
    }

    private void Window_OnResize(Size obj)
    {
        this.isNeedRepopulateTable = true;
    }

    private void OnWidgetControllerValueChanged(ViewController viewController)
    {
        this.widget = (FinancialJuiceWidget)(viewController as DropDownViewController).SelectedItem.Value;
        this.isNeedRepopulateTable = true;
        this.UpdateVisible();
    }

    private void OnEconomicCalendarWidgetDisplayModeControllerValueChanged(ViewController viewController)
    {

        isNeedRepopulateTable = true;

    }

    private void PopulateTable()
    {
        string action;

        // Fixed margins are taken off the window size, e.g. a 700x600 window gives a 693x535
        // widget.
        int width = this.Window.Size.Width - 7;
        int height = this.Window.Size.Height - 65;

        switch (this.widget)
        {
            case FinancialJuiceWidget.Headlines:
                action = $"createHeadlinesTable({width},{height})";
                break;

            default:

                // Each channel becomes two hex digits, then lowercased, e.g. R=255, G=128, B=0
                // gives "ff8000".
                var fontColorHex = $"{this.fontColor.R:X2}{this.fontColor.G:X2}{this.fontColor.B:X2}".ToLower();
                var backColorHex = $"{this.backColor.R:X2}{this.backColor.G:X2}{this.backColor.B:X2}".ToLower(); ;

                // The arguments are width, height, font color, background color and mode name,
                // e.g. createEconomicCalendarTable(693,535,"ff8000","000000", "Table").
                action = $"createEconomicCalendarTable({width},{height},\"{fontColorHex}\",\"{backColorHex}\", \"{this.economicCalendarWidgetDisplayMode}\")";

                break;

        };

        // One browser update carries the built call string; the page content is not changed
        // anywhere else in this class.
        this.Window.Browser.UpdateHtml("", HtmlAction.InsertBeforeEnd, action);
    }
    /// <summary>
    /// Called once per second on application timer.
    /// </summary>
    public override void OnAsyncTimer()
    {
        base.OnAsyncTimer();
        if (this.isNeedRepopulateTable)
        {
            this.PopulateTable();
            // The flag is cleared only after PopulateTable returns; if it throws, the flag stays
            // set and the next tick tries again.
            this.isNeedRepopulateTable = false;
        }
    }

    protected IHTMLNativeControl contentBrowser;

    private void UpdateVisible()
    {
        // The display-mode drop-down is enabled only while the economic calendar is the selected
        // widget.
        if (this.widget == FinancialJuiceWidget.EconomicCalendar)
        {
            this.economicCalendarWidgetDisplayModeController.Enabled = true;
        }
        else
        {
            this.economicCalendarWidgetDisplayModeController.Enabled = false;
        }
    }



    public override void OnThemeChanged()
    {
        base.OnThemeChanged();
        this.fontColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        this.backColor = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
        this.isNeedRepopulateTable = true;

    }

    public override ConnectionDependency GetConnectionStateDependency()
    {
        // The panel does not depend on any trading connection state.
        return ConnectionDependency.NoDependency;
    }


    public override void Dispose()
    {
        // Removes the three handlers attached in Initialize and Populate.
        this.Window.Resize -= Window_OnResize;
        widgetController.ValueChanged -= OnWidgetControllerValueChanged;
        economicCalendarWidgetDisplayModeController.ValueChanged -= OnEconomicCalendarWidgetDisplayModeControllerValueChanged;
    }

    #endregion
}

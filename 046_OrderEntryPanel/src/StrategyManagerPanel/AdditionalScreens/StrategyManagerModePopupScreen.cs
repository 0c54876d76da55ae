/*
 * A small popup window with two checkboxes that show and change whether the metrics table and the
 * logs table are visible. The object holding those flags arrives as the "PARAMETER" plugin
 * parameter and is stored in tablesVisibilityObject. Initialize must run before Populate because
 * it creates the checkbox controllers that Populate and Localize use. Populate copies the flags
 * into the checkboxes while suppressEvents is set. A later user click goes through a ValueChanged
 * handler and writes the new state back onto the shared object.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace StrategyManagerPanel.AdditionalScreens;

public sealed class StrategyManagerModePopupScreen : Plugin
{
    #region Constants

    /// <summary>
    /// Used as the plugin Name in GetInfo.
    /// </summary>
    public const string STRATEGY_MANAGER_SELECT_MODE_POPUP_SCREEN_NAME = "StrategyManagerModePopupScreen";

    /// <summary>
    /// Element ids in the HTML template that each CheckBoxViewController binds to.
    /// </summary>
    private const string METRICS_ID = "metrics";
    private const string LOGS_ID = "logs";

    #endregion Constants

    #region Variables

    /// <summary>
    /// True only while Populate sets the checkboxes from code, so that the ValueChanged handlers
    /// ignore that echo and do not write the same values back.
    /// </summary>
    private bool suppressEvents;
    private CheckBoxViewController metricsController;
    private CheckBoxViewController logsController;
    /// <summary>
    /// Shared with whoever opened the popup, so the handlers change that caller's flags directly;
    /// it is kept across Populate calls.
    /// </summary>
    private IStrategyManagerTablesVisibility tablesVisibilityObject;

    #endregion Variables

    #region Overridden properties and methods

    public static PluginInfo GetInfo()
    {
        return new PluginInfo
        {
            Name = STRATEGY_MANAGER_SELECT_MODE_POPUP_SCREEN_NAME,
            TemplateName = "StrategyManagerModeSelector.html",
            FolderName = "StrategyManagerPanel",
            WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
            {
                WindowDefaultPositionType = NativeWindowDefaultPositionType.ParentCenter,
                CachingBehavior = CachingBehavior.Singleton,
                ResizeMode = NativeResizeMode.NoResize,
                WindowBehavior = NativeWindowBehavior.ToolWindow,
                ShowInTaskbar = false
            },
        };
    }

    public override Size DefaultSize => new(210, 360);

    public override void Initialize()
    {
        base.Initialize();

        metricsController = new CheckBoxViewController(Window.Browser, METRICS_ID);
        metricsController.Initialize();
        // Handlers are subscribed before the first Populate, and they return early while
        // suppressEvents is set.
        metricsController.ValueChanged += MetricsController_ValueChanged;
        metricsController.Populate();

        logsController = new CheckBoxViewController(Window.Browser, LOGS_ID);
        logsController.Initialize();
        logsController.ValueChanged += LogsController_ValueChanged;
        logsController.Populate();
    }

    public override void Populate(PluginParameters args = null)
    {
        base.Populate(args);

        // The stored object is replaced only when the parameter has the right type; null args or
        // another type keep the earlier object.
        if (args?.GetParam("PARAMETER") is IStrategyManagerTablesVisibility tablesVisibility)
        {
            tablesVisibilityObject = tablesVisibility;
        }

        // Without any object there is nothing to mirror, so the checkboxes keep their current
        // state.
        if (tablesVisibilityObject == null)
        {
            return;
        }

        suppressEvents = true;

        metricsController.Checked = tablesVisibilityObject.IsMetricsTableVisible;
        logsController.Checked = tablesVisibilityObject.IsLogsTableVisible;

        suppressEvents = false;
    }

    public override void Localize()
    {
        base.Localize();

        metricsController.Label = loc._("Metrics");
        logsController.Label = loc._("Logs");
    }

    public override void Dispose()
    {
        base.Dispose();

        // The null checks cover disposal before Initialize has created the controllers;
        // unsubscribing stops late events from reaching the handlers.
        if (metricsController != null)
        {
            metricsController.ValueChanged -= MetricsController_ValueChanged;
            metricsController.Dispose();
        }

        if (logsController != null)
        {
            logsController.ValueChanged -= LogsController_ValueChanged;
            logsController.Dispose();
        }
    }

    #endregion Overridden properties and methods

    #region Event handlers

    private void LogsController_ValueChanged(ViewController viewController)
    {
        if (suppressEvents)
        {
            return;
        }

        tablesVisibilityObject.IsLogsTableVisible = logsController.Checked;
    }

    private void MetricsController_ValueChanged(ViewController viewController)
    {
        if (suppressEvents)
        {
            return;
        }

        tablesVisibilityObject.IsMetricsTableVisible = metricsController.Checked;
    }

    #endregion Event handlers
}

/*
 * Keeps chart alert lines in the global composite tools cache in step with price alert monitors.
 * The constructor builds a line for each existing price monitor and then follows the alerts
 * manager's Updated event, creating, refreshing or removing the matching
 * AlertHorizontalLineDataCacheTool. A tool and a monitor are matched only by AlertMonitorId equal
 * to the monitor's UniqueId, found by a linear scan of the cache in FindTool. A tool flagged
 * IsAlertMonitorProcessingNow is skipped by updates and removals.
 */
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.AlertMonitors;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
using Application = TradingPlatform.PresentationLayer.Plugins.Application;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public partial class AlertMonitorsObserver
{
    public AlertMonitorsObserver()
    {
        // A monitor reached by both this loop and the event does not get two lines, since
        // CreateTool returns early when a tool with that id already exists.
        Application.Instance.Alerts.Updated += OnAlertsUpdated;
        foreach (var alertMonitor in Application.Instance.Alerts.OfType<IPriceAlertMonitor>())
        {
            CreateTool(alertMonitor);
        }
    }

    private void OnAlertsUpdated(object sender, AlertsManagerEventArgs e)
    {
        // Non-price monitors are ignored, and lifecycle values other than New, Updated and Deleted
        // fall through the switch with no effect.
        if (e.AlertMonitor is not IPriceAlertMonitor priceAlertMonitor) return;
        switch (e.Lifecycle)
        {
            case EntityLifecycle.New:
                CreateTool(priceAlertMonitor);
                break;
            case EntityLifecycle.Updated:
                UpdateTool(priceAlertMonitor);
                break;
            case EntityLifecycle.Deleted:
                RemoveTool(priceAlertMonitor);
                break;
        }
    }

    /// <summary>
    /// Binds the given tool to the price monitor named by its AlertMonitorId and returns false when
    /// no monitor has that id or it is not a price monitor. The first cached tool already bound to
    /// that monitor is unbound and removed before the given tool is refreshed from it.
    /// </summary>
    internal static bool TryAttachAlertMonitor(AlertHorizontalLineDataCacheTool tool)
    {
        var priceAlertMonitor = Application.Instance.Alerts.FirstOrDefault(a => a.UniqueId == tool.AlertMonitorId) as IPriceAlertMonitor;
        if (priceAlertMonitor is null) return false;

        var toolForDelete = FindTool(priceAlertMonitor.UniqueId);
        if (toolForDelete is not null)
        {
            toolForDelete.AlertMonitorId = null;
            CompositeToolsCache.GlobalCache.Remove(toolForDelete);
        }

        tool.Update(priceAlertMonitor);
        return true;
    }

    private void CreateTool(IPriceAlertMonitor a)
    {
        // The early return fires when this monitor already has a line, and also whenever any alert
        // line is being processed, whichever monitor it belongs to.
        var exists = CompositeToolsCache.GlobalCache.GetAll().OfType<AlertHorizontalLineDataCacheTool>().Any(t => t.IsAlertMonitorProcessingNow || t.AlertMonitorId == a.UniqueId);
        if (exists) return;

        var alertHorizontalLineDataCacheTool = DataCacheTool.Create(DrawingType.AlertHorizontalLine) as AlertHorizontalLineDataCacheTool;
        if (alertHorizontalLineDataCacheTool is null) return;

        var settings = Application.Instance.Settings.GetDefaultSettings(TemplateType.MvcDrawingTool, alertHorizontalLineDataCacheTool.Name);
        if (settings is not null) alertHorizontalLineDataCacheTool.Settings = settings;
        alertHorizontalLineDataCacheTool.AlertMonitorId = a.UniqueId;
        alertHorizontalLineDataCacheTool.Symbol = a.CurrentSymbol;
        alertHorizontalLineDataCacheTool.Availability = DrawingAvailability.SymbolGlobal;
        // Filled from the monitor before Add, so the tool enters the cache already holding current
        // values.
        alertHorizontalLineDataCacheTool.Update(a);
        CompositeToolsCache.GlobalCache.Add(alertHorizontalLineDataCacheTool);
    }

    private void UpdateTool(IPriceAlertMonitor a)
    {
        var tool = FindTool(a.UniqueId);
        if (tool is null || tool.IsAlertMonitorProcessingNow) return;
        // The same symbol means a refresh in place. For a new symbol, the old tool's id is cleared
        // and the tool is removed before CreateTool runs, because otherwise CreateTool's existence
        // check would find it and return without making the new line.
        if (tool.Symbol.IsSameAs(a.CurrentSymbol))
        {
            tool.Update(a);
        }
        else
        {
            tool.AlertMonitorId = null;
            CompositeToolsCache.GlobalCache.Remove(tool);
            CreateTool(a);
        }
    }

    private void RemoveTool(IPriceAlertMonitor a)
    {
        var tool = FindTool(a.UniqueId);
        if (tool is null || tool.IsAlertMonitorProcessingNow) return;
        CompositeToolsCache.GlobalCache.Remove(tool);
    }

    private static AlertHorizontalLineDataCacheTool FindTool(string a)
    {
        // Returns null when no cached alert line carries this id.
        return CompositeToolsCache.GlobalCache.GetAll().OfType<AlertHorizontalLineDataCacheTool>().FirstOrDefault(v => v.AlertMonitorId == a);
    }
}

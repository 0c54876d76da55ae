/*
 * Defines the hotkeys a chart panel exposes, as nested classes that each override Action(object
 * sender) and do nothing unless the sender is a ChartPanel. The trading hotkeys check a panel flag
 * before acting. EnabledKeyBoardTrading gates most of them, while the reduce-only and
 * keyboard-trading toggles use their own flags. The order-clearing hotkeys ask for confirmation,
 * then start one background ModifyOrder request for each matching order on the chart's instrument.
 * The chart hotkeys either run a command through chart.CommandProcessor.ExecuteCommand or call a
 * navigation method on the chart. RemoveChartObjectsHotkey is a single class whose behaviour is
 * chosen by its Information.Id, which its static factory methods set from shared static strings.
 */
using ChartPanel.Controls;
using ChartPanel.Controls.ObjectTreeList;
using ChartPanel.Controls.Stx;
using ChartPanel.Hotkeys;
using ChartPanel.Interfaces.IStx;
using ChartPanel.Models;
using ChartPanel.Services;
using ChartPanel.Services.Config;
using ChartPanel.Services.PositionService;
using System;
using System.ComponentModel.Design;
using System.Drawing.Imaging;
using System.Linq;
using System.Text.Json;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Workspaces.WorkspaceItemSpecificSettingsProviders;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Chart;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.OrderPanel;
using TradingPlatform.PresentationLayer.Plugins.OrderPanel.Order;
using TradingPlatform.PresentationLayer.Plugins.Services;
using TradingPlatform.PresentationLayer.Plugins.Services.AssetTree;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Preferences;
using TradingPlatform.PresentationLayer.Plugins.Services.SymbolsMapping;
using TradingPlatform.PresentationLayer.Plugins.TabControl;
using TradingPlatform.PresentationLayer.Plugins.TabControl.Command;
using TradingPlatform.PresentationLayer.Plugins.TabControl.Group;
using TradingPlatform.PresentationLayer.Plugins.ToolbarButton;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.Main;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.ViewportCoordinates;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Indicators;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Overlays;
using TradingPlatform.PresentationLayer.Renderers.LadderView;

namespace ChartPanel;

public partial class ChartPanel : Plugin, IGetOrderParameters, 
    IIndicatorSupportedPlugin, IAggregationSupportedPlugin, IDrawingToolSupportedPlugin, 
    ISymbolsMappingDependency, ILinkable, ILinkingArgumentProvider, ILinkingArgumentHandler, ISupportGlobalRefreshAndReloadHistory
{
    internal partial class CancellAllSlHotkey : Hotkey
    {
        /// <summary>
        /// Acts only when keyboard trading is enabled on the panel, and logs the hotkey id with the
        /// panel title before asking the user. All order work happens inside the confirmation
        /// callback, so nothing is changed until the user answers Yes.
        /// </summary>
        public override void Action(object sender)
        {
            if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
            {
                Core.Instance.Loggers.Log(chartPanel.Title + " processing hotkey: " + Information.Id);
                Application.Instance.Notifications.ShowConfirmation(loc._("Are you sure want to cancel all SL?"), delegate (MessageBoxResult result)
                {
                    if (result == MessageBoxResult.Yes)
                    {
                        // The order list is read when the user confirms, not when the key is
                        // pressed, so orders placed or filled in between are included or left out
                        // accordingly. Orders whose StopLoss is already null are skipped, so a
                        // second press finds nothing to change.
                        foreach (Order item in from o in Core.Instance.Orders
                            where o.Symbol == chartPanel.chart.Instrument && o.StopLoss != null
                            select o)
                        {
                            // Copies the loop item into a local so that each started task works on
                            // its own order.
                            Order order = item;
                            // Each request is built from the order with only StopLoss set to null,
                            // and it runs on its own task so the confirmation callback returns at
                            // once. The tasks are not kept, so nothing here waits on their
                            // results.
                            Task.Factory.StartNew(() => Core.Instance.ModifyOrder(new ModifyOrderRequestParameters(order)
                            {
                                StopLoss = null
                            }));
                        }
                    }
                }, "ConfirmOrderPositionModification");
            }
        }
    }

    internal class CancellAllTpHotkey : Hotkey
    {
        /// <summary>
        /// NativeKey.None with default modifiers leaves the hotkey unbound until the user assigns a
        /// key. The display name goes through loc._, while the id stays the plain English string,
        /// and the hotkey is listed under the Trading group.
        /// </summary>
        public CancellAllTpHotkey()
            : base(new HotkeyInformation(NativeKey.None, default(NativeModifierKeys), loc._("Cancell all TP"), "Cancell all TP")
            {
                GroupName = "Trading"
            })
        {
        }

        /// <summary>
        /// Follows the same gate, log and confirmation flow as the stop-loss variant, but it
        /// selects orders with a TakeProfit and clears only that field.
        /// </summary>
        public override void Action(object sender)
        {
            if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
            {
                Core.Instance.Loggers.Log(chartPanel.Title + " processing hotkey: " + Information.Id);
                Application.Instance.Notifications.ShowConfirmation(loc._("Are you sure want to cancel all TP?"), delegate (MessageBoxResult result)
                {
                    if (result == MessageBoxResult.Yes)
                    {
                        // For example, among three orders on the chart's instrument where only one
                        // has a TakeProfit, only that one order gets a modify request.
                        foreach (Order item in from o in Core.Instance.Orders
                            where o.Symbol == chartPanel.chart.Instrument && o.TakeProfit != null
                            select o)
                        {
                            Order order = item;
                            Task.Factory.StartNew(() => Core.Instance.ModifyOrder(new ModifyOrderRequestParameters(order)
                            {
                                TakeProfit = null
                            }));
                        }
                    }
                }, "ConfirmOrderPositionModification");
            }
        }
    }

    internal class CancellAllSlTpHotkey : Hotkey
    {
        /// <summary>
        /// Like the other trading hotkeys, this one has no default key and is listed under the
        /// Trading group.
        /// </summary>
        public CancellAllSlTpHotkey()
            : base(new HotkeyInformation(NativeKey.None, default(NativeModifierKeys), loc._("Cancell all SL/TP"), "Cancell all SL/TP")
            {
                GroupName = "Trading"
            })
        {
        }

        public override void Action(object sender)
        {
            if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
            {
                Core.Instance.Loggers.Log(chartPanel.Title + " processing hotkey: " + Information.Id);
                Application.Instance.Notifications.ShowConfirmation(loc._("Are you sure want to cancel all SL/TP?"), delegate (MessageBoxResult result)
                {
                    if (result == MessageBoxResult.Yes)
                    {
                        // An order qualifies if it has either protection. The request then clears
                        // both fields, so an order with only a StopLoss also has its TakeProfit
                        // set to null.
                        foreach (Order item in from o in Core.Instance.Orders
                            where o.Symbol == chartPanel.chart.Instrument && (o.TakeProfit != null || o.StopLoss != null)
                            select o)
                        {
                            Order order = item;
                            Task.Factory.StartNew(() => Core.Instance.ModifyOrder(new ModifyOrderRequestParameters(order)
                            {
                                StopLoss = null,
                                TakeProfit = null
                            }));
                        }
                    }
                }, "ConfirmOrderPositionModification");
            }
        }
    }

    /// <summary>
    /// Has no default key and is listed under the Trading group.
    /// </summary>
    internal class MatchQuantityToPositionSizeHotkey : Hotkey
    {
        public MatchQuantityToPositionSizeHotkey()
            : base(new HotkeyInformation(NativeKey.None, default(NativeModifierKeys), loc.key("Set Quantity to match position size"), "Set Quantity to match position size")
            {
                GroupName = "Trading"
            })
        {
        }

        public override void Action(object sender)
        {
            // Does not change orders itself. It sets the "ExecuteAction" shared property on the
            // panel's oePlugin to "matchQtyToPositionSize". The cast is a direct cast, so a
            // non-null oePlugin must implement ISharedProperties, and a null oePlugin makes the
            // call a no-op.
            if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
            {
                ((ISharedProperties)(object)chartPanel.oePlugin)?.SetSharedPropertyValue("ExecuteAction", "matchQtyToPositionSize");
            }
        }
    }

    internal class ToggleReduceOnlyHotkey : Hotkey
    {
        /// <summary>
        /// This is the only trading hotkey here with a default key, R without modifiers.
        /// </summary>
        public ToggleReduceOnlyHotkey()
            : base(new HotkeyInformation(NativeKey.R, default(NativeModifierKeys), loc.key("Toggle Reduce-Only"), "Toggle Reduce-Only")
            {
                GroupName = "Trading"
            })
        {
        }

        public override void Action(object sender)
        {
            // Gated on the chart's MouseTradingEnabled rather than EnabledKeyBoardTrading. A null
            // chart makes the comparison false, so the press is ignored.
            if (sender is ChartPanel chartPanel && chartPanel.chart?.MouseTradingEnabled == true)
            {
                // Stores this hotkey's information on the panel before flipping ReduceOnlyMode, so
                // the panel holds it by the time the mode changes.
                chartPanel.reduceOnlyHotkeyInfo = base.Information;
                chartPanel.chart.ReduceOnlyMode = !chartPanel.chart.ReduceOnlyMode;
            }
        }
    }

    internal class ToggleKeyboardTradingHotkey : Hotkey
    {
        public ToggleKeyboardTradingHotkey()
            : base(new HotkeyInformation(NativeKey.None, default(NativeModifierKeys), loc.key("Toggle keyboard trading"), "Toggle keyboard trading")
            {
                GroupName = "Trading"
            })
        {
        }

        public override void Action(object sender)
        {
            // Requires IsTradingAllowed for both directions, so keyboard trading cannot be
            // switched off with this hotkey while trading is not allowed either.
            if (sender is ChartPanel chartPanel && chartPanel.IsTradingAllowed)
            {
                chartPanel.EnabledKeyBoardTrading = !chartPanel.EnabledKeyBoardTrading;
            }
        }
    }

    internal class ToggleTradingToolbarHotkey : Hotkey
    {
        public ToggleTradingToolbarHotkey()
            : base(new HotkeyInformation(NativeKey.None, default(NativeModifierKeys), loc.key("Toggle trading toolbar"), "Toggle trading toolbar")
            {
                GroupName = "Trading"
            })
        {
        }

        /// <summary>
        /// Has no trading gate, and each press runs a new ShowTradingToolbarChartCommand. The chart
        /// is not null-checked here, so the panel must have a chart.
        /// </summary>
        public override void Action(object sender)
        {
            if (sender is ChartPanel chartPanel)
            {
                chartPanel.chart.CommandProcessor.ExecuteCommand(new ShowTradingToolbarChartCommand(chartPanel.chart));
            }
        }
    }

    /// <summary>
    /// A single class serves eight actions, and which ones it performs depends only on
    /// Information.Id. An instance whose id matches none of the static strings does nothing.
    /// </summary>
    public class RemoveChartObjectsHotkey : Hotkey
    {
        /// <summary>
        /// Each static string serves two roles. It is the hotkey id stored by the factory methods,
        /// and it is the value Action compares against. A factory and Action must therefore refer
        /// to the same field, or the hotkey silently does nothing.
        /// </summary>
        private static readonly string REMOVE_INDICATORS_ACTION = loc.key("Remove indicators");

        private static readonly string REMOVE_OVERLAYS_ACTION = loc.key("Remove overlays");

        private static readonly string REMOVE_DRAWINGS_ACTION = loc.key("Remove drawings");

        private static readonly string REMOVE_CHART_OBJECTS_ACTION = loc.key("Remove all chart objects");

        private static readonly string SHOW_HIDE_CHART_DRAWINGS_ACTION = loc.key("Show/Hide all drawings");

        private static readonly string SHOW_HIDE_CHART_INDICTORS_ACTION = loc.key("Show/Hide all indicators");

        private static readonly string SHOW_HIDE_CHART_OVERLAYS_ACTION = loc.key("Show/Hide all overlays");

        /// <summary>
        /// The "all chart objects" ids are combined actions. In Action they match the checks for
        /// indicators, overlays and drawings as well as their own.
        /// </summary>
        private static readonly string SHOW_HIDE_CHART_OBJECTS_ACTION = loc.key("Show/Hide all chart objects");

        public RemoveChartObjectsHotkey(HotkeyInformation hotkeyInfo)
            : base(hotkeyInfo)
        {
        }

        public override void Action(object sender)
        {
            if (!(sender is ChartPanel chartPanel))
            {
                return;
            }

            // The checks are independent ifs rather than else-ifs, so one id can trigger several
            // commands in order. For example, "Remove all chart objects" passes the first three
            // checks and removes indicators, then overlays, then drawings, while "Remove
            // indicators" passes only the first.
            if (base.Information.Id == REMOVE_INDICATORS_ACTION || base.Information.Id == REMOVE_CHART_OBJECTS_ACTION)
            {
                chartPanel.chart.CommandProcessor.ExecuteCommand(new RemoveAllIndicatorsChartCommand(chartPanel.chart));
            }

            if (base.Information.Id == REMOVE_OVERLAYS_ACTION || base.Information.Id == REMOVE_CHART_OBJECTS_ACTION)
            {
                chartPanel.chart.CommandProcessor.ExecuteCommand(new RemoveAllOverlaysChartCommand(chartPanel.chart));
            }

            if (base.Information.Id == REMOVE_DRAWINGS_ACTION || base.Information.Id == REMOVE_CHART_OBJECTS_ACTION)
            {
                chartPanel.chart.CommandProcessor.ExecuteCommand(new RemoveAllDrawingsChartCommand(chartPanel.chart));
            }

            // With "Show/Hide all chart objects", the three visibility commands run in the order
            // drawings, indicators, overlays. With a single-kind id, only one of them runs.
            if (base.Information.Id == SHOW_HIDE_CHART_DRAWINGS_ACTION || base.Information.Id == SHOW_HIDE_CHART_OBJECTS_ACTION)
            {
                chartPanel.chart.CommandProcessor.ExecuteCommand(new AllDrawingsVisibilityChartCommand(chartPanel.chart));
            }

            if (base.Information.Id == SHOW_HIDE_CHART_INDICTORS_ACTION || base.Information.Id == SHOW_HIDE_CHART_OBJECTS_ACTION)
            {
                chartPanel.chart.CommandProcessor.ExecuteCommand(new AllIndicatorsVisibilityChartCommand(chartPanel.chart));
            }

            if (base.Information.Id == SHOW_HIDE_CHART_OVERLAYS_ACTION || base.Information.Id == SHOW_HIDE_CHART_OBJECTS_ACTION)
            {
                chartPanel.chart.CommandProcessor.ExecuteCommand(new AllOverlaysVisibilityChartCommand(chartPanel.chart));
            }
        }

        /// <summary>
        /// Each factory passes the localized text as the display name and the raw key string as the
        /// id, which is what Action later matches. The removal factories are public, and the
        /// show/hide factories are internal.
        /// </summary>
        public static Hotkey RemoveIndicators()
        {
            return new RemoveChartObjectsHotkey(new HotkeyInformation(NativeKey.None, default(NativeModifierKeys), loc._(REMOVE_INDICATORS_ACTION), REMOVE_INDICATORS_ACTION));
        }

        public static Hotkey RemoveOverlays()
        {
            return new RemoveChartObjectsHotkey(new HotkeyInformation(NativeKey.None, default(NativeModifierKeys), loc._(REMOVE_OVERLAYS_ACTION), REMOVE_OVERLAYS_ACTION));
        }

        public static Hotkey RemoveDrawings()
        {
            return new RemoveChartObjectsHotkey(new HotkeyInformation(NativeKey.None, default(NativeModifierKeys), loc._(REMOVE_DRAWINGS_ACTION), REMOVE_DRAWINGS_ACTION));
        }

        public static Hotkey RemoveAllObjects()
        {
            return new RemoveChartObjectsHotkey(new HotkeyInformation(NativeKey.None, default(NativeModifierKeys), loc._(REMOVE_CHART_OBJECTS_ACTION), REMOVE_CHART_OBJECTS_ACTION));
        }

        internal static Hotkey ShowOrHideAllIndicators()
        {
            return new RemoveChartObjectsHotkey(new HotkeyInformation(NativeKey.None, default(NativeModifierKeys), loc._(SHOW_HIDE_CHART_INDICTORS_ACTION), SHOW_HIDE_CHART_INDICTORS_ACTION));
        }

        internal static Hotkey ShowOrHideAllDrawings()
        {
            return new RemoveChartObjectsHotkey(new HotkeyInformation(NativeKey.None, default(NativeModifierKeys), loc._(SHOW_HIDE_CHART_DRAWINGS_ACTION), SHOW_HIDE_CHART_DRAWINGS_ACTION));
        }

        internal static Hotkey ShowOrHideAllOverlays()
        {
            return new RemoveChartObjectsHotkey(new HotkeyInformation(NativeKey.None, default(NativeModifierKeys), loc._(SHOW_HIDE_CHART_OVERLAYS_ACTION), SHOW_HIDE_CHART_OVERLAYS_ACTION));
        }

        internal static Hotkey ShowOrHideAllObjects()
        {
            return new RemoveChartObjectsHotkey(new HotkeyInformation(NativeKey.None, default(NativeModifierKeys), loc._(SHOW_HIDE_CHART_OBJECTS_ACTION), SHOW_HIDE_CHART_OBJECTS_ACTION));
        }
    }

    internal class ToggleLockAllDrawingsHotkey : Hotkey
    {
        /// <summary>
        /// Unlike the trading hotkeys, this one sets no GroupName and has no default key. Each
        /// press runs SetLockDrawingsChartCommand on the panel's chart.
        /// </summary>
        public ToggleLockAllDrawingsHotkey()
            : base(new HotkeyInformation(NativeKey.None, default(NativeModifierKeys), loc.key("Lock/Unlock all drawings"), "Lock/Unlock all drawings"))
        {
        }

        public override void Action(object sender)
        {
            if (sender is ChartPanel chartPanel)
            {
                chartPanel.chart.CommandProcessor.ExecuteCommand(new SetLockDrawingsChartCommand(chartPanel.chart));
            }
        }
    }

    internal class ShowBeginningOfChartHotkey : Hotkey
    {
        /// <summary>
        /// Bound to Home by default and calls chart.ToBegin.
        /// </summary>
        public ShowBeginningOfChartHotkey()
            : base(new HotkeyInformation(NativeKey.Home, default(NativeModifierKeys), loc.key("Show beginning of chart"), "Show beginning of chart"))
        {
        }

        public override void Action(object sender)
        {
            if (sender is ChartPanel chartPanel)
            {
                chartPanel.chart.ToBegin();
            }
        }
    }

    internal class ShowEndOfChartHotkey : Hotkey
    {
        /// <summary>
        /// Bound to End by default and calls chart.ToEnd.
        /// </summary>
        public ShowEndOfChartHotkey()
            : base(new HotkeyInformation(NativeKey.End, default(NativeModifierKeys), loc.key("Show end of chart"), "Show end of chart"))
        {
        }

        public override void Action(object sender)
        {
            if (sender is ChartPanel chartPanel)
            {
                chartPanel.chart.ToEnd();
            }
        }
    }

    internal class ShowNextPartOfChartHotkey : Hotkey
    {
        /// <summary>
        /// PageUp is paired with PageForward, the "next part" of the chart.
        /// </summary>
        public ShowNextPartOfChartHotkey()
            : base(new HotkeyInformation(NativeKey.PageUp, default(NativeModifierKeys), loc.key("Show next part of chart"), "Show next part of chart"))
        {
        }

        public override void Action(object sender)
        {
            if (sender is ChartPanel chartPanel)
            {
                chartPanel.chart.PageForward();
            }
        }
    }

    internal class ShowPreviousPartOfChartHotkey : Hotkey
    {
        /// <summary>
        /// PageDown is paired with PageBack, the "previous part" of the chart.
        /// </summary>
        public ShowPreviousPartOfChartHotkey()
            : base(new HotkeyInformation(NativeKey.PageDown, default(NativeModifierKeys), loc.key("Show previous part of chart"), "Show previous part of chart"))
        {
        }

        public override void Action(object sender)
        {
            if (sender is ChartPanel chartPanel)
            {
                chartPanel.chart.PageBack();
            }
        }
    }

    /// <summary>
    /// One instance exists per drawing tool, and the DrawingType passed in decides what a press
    /// starts drawing.
    /// </summary>
    public class DrawDrawingToolHotkey : Hotkey
    {
        private readonly DrawingType drawingType;

        public DrawDrawingToolHotkey(HotkeyInformation hotkeyInfo, DrawingType drawingType)
            : base(hotkeyInfo)
        {
            // The group is set on the passed information after the base constructor has received
            // it, and it replaces any GroupName the caller set.
            hotkeyInfo.GroupName = "Drawing tool";
            this.drawingType = drawingType;
        }

        public override void Action(object sender)
        {
            if (sender is ChartPanel chartPanel)
            {
                // Each press starts creating a new drawing of the stored type through the chart's
                // command processor, with null as the third argument.
                chartPanel.chart.CommandProcessor.ExecuteCommand(new CreationDrawingChartCommand(chartPanel.chart, drawingType, null));
            }
        }
    }

    public class RemoveAllAlertsHotkey : Hotkey
    {
        /// <summary>
        /// Has no default key and sets no group.
        /// </summary>
        public RemoveAllAlertsHotkey()
            : base(new HotkeyInformation(NativeKey.None, default(NativeModifierKeys), loc.key("Remove all alerts"), "Remove all alerts"))
        {
        }

        public override void Action(object sender)
        {
            if (sender is ChartPanel chartPanel)
            {
                // Selects both horizontal and vertical alert tools by their data cache type.
                // ToArray fixes the set before the removal command runs, so the command gets a
                // list that does not change while drawings are removed. If the chart has no
                // alerts, an empty array is passed.
                ToolView[] objects = chartPanel.chart.ToolsRenderer.AllTools.Where((ToolView d) => d.dataCacheTool.Type == DrawingType.AlertHorizontal || d.dataCacheTool.Type == DrawingType.AlertVertical).ToArray();
                chartPanel.chart.CommandProcessor.ExecuteCommand(new RemoveMultipleDrawingsChartCommand(chartPanel.chart, objects));
            }
        }
    }

    public partial class RemoveHorizontalAlertsHotkey : Hotkey
    {
        /// <summary>
        /// Has no default key, and its display name is localized through loc.key while the id stays
        /// the plain English string.
        /// </summary>
        public RemoveHorizontalAlertsHotkey()
            : base(new HotkeyInformation(NativeKey.None, default(NativeModifierKeys), loc.key("Remove horizontal alerts"), "Remove horizontal alerts"))
        {
        }
    }
}

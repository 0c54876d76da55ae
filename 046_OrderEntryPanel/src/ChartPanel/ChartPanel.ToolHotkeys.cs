/*
 * Defines the chart panel's hotkeys as nested Hotkey subclasses. Most Action overrides first check
 * that the sender is a ChartPanel, then build a command over the panel's chart and pass it to that
 * chart's CommandProcessor; any other sender is ignored. Each constructor passes a
 * HotkeyInformation holding a default key and modifiers, a localized display name and a string id.
 * Some actions call base.Action first, and the volume-analysis and order-entry ones catch and log
 * exceptions. ChangeTradingToolVisibilityHotkey is one class behind three hotkeys: static
 * factories set its id, and Action switches on that id.
 */
using System;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.SymbolsMapping;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Indicators;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using DrawingType = TradingPlatform.BusinessLayer.Chart.DrawingType;

namespace ChartPanel
{
    public partial class ChartPanel : Plugin, IGetOrderParameters, IIndicatorSupportedPlugin,
        IAggregationSupportedPlugin, IDrawingToolSupportedPlugin, ISymbolsMappingDependency, ILinkable, ILinkingArgumentProvider, ILinkingArgumentHandler, ISupportGlobalRefreshAndReloadHistory
    {
        public partial class RemoveHorizontalAlertsHotkey : Hotkey
        {
            /// <summary>
            /// Removes every horizontal-line alert on the chart with one
            /// RemoveMultipleDrawingsChartCommand, not one command per drawing. If the chart has no
            /// such alerts, the command is still run with an empty array.
            /// </summary>
            public override void Action(object sender)
            {
                if (sender is ChartPanel chartPanel)
                {
                    // ToArray runs the filter now, so the command gets a fixed set of tools rather
                    // than a lazy query over AllTools that would be read while drawings are being
                    // removed.
                    var toolsToBeRemoved = chartPanel.chart.ToolsRenderer.AllTools.Where(d => d.dataCacheTool.Type == DrawingType.HorizontalLineAlert).ToArray();
                    chartPanel.chart.CommandProcessor.ExecuteCommand(new RemoveMultipleDrawingsChartCommand(chartPanel.chart, toolsToBeRemoved));
                }
            }
        }

        public class RemoveVerticalAlertsHotkey : Hotkey
        {
            /// <summary>
            /// NativeKey.None with no modifiers gives this hotkey no default key. It only fires
            /// once a key is bound to it.
            /// </summary>
            public RemoveVerticalAlertsHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Remove vertical alerts"), "Remove vertical alerts"))
            {
            }

            /// <summary>
            /// Same pattern as the horizontal case, filtering on DrawingType.VerticalLineAlert
            /// instead.
            /// </summary>
            public override void Action(object sender)
            {
                if (sender is ChartPanel chartPanel)
                {
                    var toolsToBeRemoved = chartPanel.chart.ToolsRenderer.AllTools.Where(d => d.dataCacheTool.Type == DrawingType.VerticalLineAlert).ToArray();
                    chartPanel.chart.CommandProcessor.ExecuteCommand(new RemoveMultipleDrawingsChartCommand(chartPanel.chart, toolsToBeRemoved));
                }
            }
        }

        public class EnableMouseTradingHotkey : Hotkey
        {
            /// <summary>
            /// The id "SET_CHART_MOUSE_TRADING" uses a different naming style from the plain-text
            /// ids used by most other hotkeys here, so keep it unchanged for any binding stored
            /// under it.
            /// </summary>
            public EnableMouseTradingHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Mouse trading"), "SET_CHART_MOUSE_TRADING"))
            {
            }

            public override void Action(object sender)
            {
                base.Action(sender);
                // base.Action runs before this guard, so it runs even for a non-panel sender. The
                // mouse-trading command is sent only when the panel's mouse-trading button
                // controller is Enabled; otherwise the hotkey does nothing beyond the base call.
                if (!(sender is ChartPanel chartPanel) || !chartPanel.mouseTradingButtonViewController.Enabled) return;

                chartPanel.chart.CommandProcessor.ExecuteCommand(new MouseTradingChartCommand(chartPanel.chart));
            }
        }

        public class ZoomInHotkey : Hotkey
        {
            /// <summary>
            /// The default binding is the plus key with no modifiers. The two false arguments are
            /// passed as they stand to ZoomInChartCommand.
            /// </summary>
            public ZoomInHotkey() : base(new HotkeyInformation(NativeKey.OemPlus, NativeModifierKeys.None, loc.key("Zoom in"), "Zoom in")) { }
            public override void Action(object sender)
            {
                if (!(sender is ChartPanel chartPanel)) return;

                chartPanel.chart.CommandProcessor.ExecuteCommand(new ZoomInChartCommand(chartPanel.chart, false, false));
            }
        }

        public class ZoomOutHotkey : Hotkey
        {
            /// <summary>
            /// Mirrors ZoomInHotkey: the default binding is the minus key, and it sends
            /// ZoomOutChartCommand with the same two false arguments.
            /// </summary>
            public ZoomOutHotkey() : base(new HotkeyInformation(NativeKey.OemMinus, NativeModifierKeys.None, loc.key("Zoom out"), "Zoom out")) { }
            public override void Action(object sender)
            {
                if (!(sender is ChartPanel chartPanel)) return;

                chartPanel.chart.CommandProcessor.ExecuteCommand(new ZoomOutChartCommand(chartPanel.chart, false, false));
            }
        }

        public class AddIndicatorHotkey : Hotkey
        {
            /// <summary>
            /// Ctrl+W by default. The display name says it opens the indicators lookup, while the
            /// id stays "Add indicator".
            /// </summary>
            public AddIndicatorHotkey() : base(new HotkeyInformation(NativeKey.W, NativeModifierKeys.Control, loc.key("Open Indicators Lookup"), "Add indicator")) { }
            public override void Action(object sender)
            {
                if (!(sender is ChartPanel chartPanel)) return;

                chartPanel.chart.CommandProcessor.ExecuteCommand(new OpenIndicatorsLookupChartCommand(chartPanel.chart));
            }
        }

        /// <summary>
        /// The six Draw* hotkeys that follow differ only in the DrawingType given to
        /// CreationDrawingChartCommand. Each one passes null as the third argument and has no
        /// default key.
        /// </summary>
        public class DrawLine : Hotkey
        {
            public DrawLine() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Draw line"), "Draw line")) { }
            public override void Action(object sender)
            {
                if (!(sender is ChartPanel chartPanel)) return;

                // Passes DrawingType.Line to start creating that drawing on the chart.
                chartPanel.chart.CommandProcessor.ExecuteCommand(new CreationDrawingChartCommand(chartPanel.chart, DrawingType.Line, null));
            }
        }

        public class DrawVerticalLine : Hotkey
        {
            public DrawVerticalLine() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Draw vertical line"), "Draw vertical line")) { }
            public override void Action(object sender)
            {
                if (!(sender is ChartPanel chartPanel)) return;

                chartPanel.chart.CommandProcessor.ExecuteCommand(new CreationDrawingChartCommand(chartPanel.chart, DrawingType.VerticalLine, null));
            }
        }

        public class DrawHorizontalLine : Hotkey
        {
            public DrawHorizontalLine() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Draw horizontal line"), "Draw horizontal line")) { }
            public override void Action(object sender)
            {
                if (!(sender is ChartPanel chartPanel)) return;

                chartPanel.chart.CommandProcessor.ExecuteCommand(new CreationDrawingChartCommand(chartPanel.chart, DrawingType.HorizontalLine, null));
            }
        }

        public class DrawCrossLine : Hotkey
        {
            public DrawCrossLine() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Draw cross line"), "Draw cross line")) { }
            public override void Action(object sender)
            {
                if (!(sender is ChartPanel chartPanel)) return;

                chartPanel.chart.CommandProcessor.ExecuteCommand(new CreationDrawingChartCommand(chartPanel.chart, DrawingType.CrossLine, null));
            }
        }

        public class DrawFibonacciRetracement : Hotkey
        {
            public DrawFibonacciRetracement() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Draw fibonacci retracement"), "Draw fibonacci retracement")) { }
            public override void Action(object sender)
            {
                if (!(sender is ChartPanel chartPanel)) return;

                chartPanel.chart.CommandProcessor.ExecuteCommand(new CreationDrawingChartCommand(chartPanel.chart, DrawingType.FibonacciRetracement, null));
            }
        }

        public class DrawPriceChannel : Hotkey
        {
            public DrawPriceChannel() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Draw price channel"), "Draw price channel")) { }
            public override void Action(object sender)
            {
                if (!(sender is ChartPanel chartPanel)) return;

                chartPanel.chart.CommandProcessor.ExecuteCommand(new CreationDrawingChartCommand(chartPanel.chart, DrawingType.PriceChannel, null));
            }
        }

        public class BarByBarMovingHotkey : Hotkey
        {
            /// <summary>
            /// F12 by default. Each press sends one MoveToNextBarChartCommand.
            /// </summary>
            public BarByBarMovingHotkey() : base(new HotkeyInformation(NativeKey.F12, NativeModifierKeys.None, loc.key("Bar by bar moving"), "Bar by bar moving")) { }
            public override void Action(object sender)
            {
                if (!(sender is ChartPanel chartPanel)) return;

                chartPanel.chart.CommandProcessor.ExecuteCommand(new MoveToNextBarChartCommand(chartPanel.chart));
            }
        }

        public class ChangeSymbolHotkey : Hotkey
        {
            /// <summary>
            /// Ctrl+Q by default. It opens the symbol lookup through the chart's command processor
            /// rather than changing the symbol directly.
            /// </summary>
            public ChangeSymbolHotkey() : base(new HotkeyInformation(NativeKey.Q, NativeModifierKeys.Control, loc.key("Change symbol"), "Change symbol")) { }
            public override void Action(object sender)
            {
                if (!(sender is ChartPanel chartPanel)) return;

                chartPanel.chart.CommandProcessor.ExecuteCommand(new OpenSymbolLookupChartCommand(chartPanel.chart));
            }
        }

        public class CopySelectedToolsHotkey : Hotkey
        {
            public CopySelectedToolsHotkey() : base(new HotkeyInformation(NativeKey.C, NativeModifierKeys.Control, loc.key("Copy selected tools"), "Copy selected tools")) { }
            public override void Action(object sender)
            {
                if (!(sender is ChartPanel chartPanel)) return;

                // CopyDrawingsScope.Selected limits the copy to the drawings currently selected.
                // With nothing selected, the command still runs with that scope.
                chartPanel.chart.CommandProcessor.ExecuteCommand(new CopyDrawingsChartCommand(chartPanel.chart, CopyDrawingsScope.Selected));
            }
        }

        public class PasteAllToolsHotkey : Hotkey
        {
            public PasteAllToolsHotkey() : base(new HotkeyInformation(NativeKey.V, NativeModifierKeys.Control, loc.key("Paste tools"), "Paste tools")) { }
            public override void Action(object sender)
            {
                if (!(sender is ChartPanel chartPanel)) return;

                // Pastes without naming a scope, so what appears depends on what the last copy
                // command captured.
                chartPanel.chart.CommandProcessor.ExecuteCommand(new PasteDrawingsChartCommand(chartPanel.chart));
            }
        }

        public class RefreshHotkey : Hotkey
        {
            public RefreshHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Refresh chart"), "Refresh chart")) { }
            public override void Action(object sender)
            {
                if (!(sender is ChartPanel chartPanel)) return;

                // Runs RefreshChartCommand with false. ReloadFromServerHotkey sends the same
                // command with true, and that flag is the only difference between the two hotkeys.
                chartPanel.chart.CommandProcessor.ExecuteCommand(new RefreshChartCommand(chartPanel.chart, false));
            }
        }

        public class ReloadFromServerHotkey : Hotkey
        {
            public ReloadFromServerHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Reload history (server)"), "Reload history (server)")) { }
            public override void Action(object sender)
            {
                if (!(sender is ChartPanel chartPanel)) return;

                // The true flag matches the "Reload history (server)" label and sets this apart
                // from RefreshHotkey.
                chartPanel.chart.CommandProcessor.ExecuteCommand(new RefreshChartCommand(chartPanel.chart, true));
            }
        }

        public class ShowObjectMangerHotkey : Hotkey
        {
            public ShowObjectMangerHotkey() : base(new HotkeyInformation(NativeKey.I, NativeModifierKeys.Control, loc.key("Show Object manager"), "Show Object manager")) { }
            public override void Action(object sender)
            {
                if (!(sender is ChartPanel chartPanel)) return;

                chartPanel.chart.CommandProcessor.ExecuteCommand(new ShowObjectsManagerChartCommand(chartPanel.chart));
            }
        }

        public class MakeScreenshotHotkey : Hotkey
        {
            /// <summary>
            /// Unlike most hotkeys here, the constructor takes its HotkeyInformation from the
            /// caller, and Create supplies the default one.
            /// </summary>
            public MakeScreenshotHotkey(HotkeyInformation hotkeyInfo) : base(hotkeyInfo) { }

            /// <summary>
            /// Builds the default Ctrl+P hotkey. The name is localized with loc._ rather than the
            /// loc.key used elsewhere in this file.
            /// </summary>
            internal static Hotkey Create()
            {
                return new MakeScreenshotHotkey(new HotkeyInformation(NativeKey.P, NativeModifierKeys.Control, loc._("Make screenshot"), "Make screenshot"));
            }

            public override void Action(object sender)
            {
                base.Action(sender);
                // Accepts any Plugin, not only ChartPanel, and copies that plugin's screenshot to
                // the clipboard. For any other sender, only base.Action runs.
                if (sender is Plugin plugin)
                    plugin.SaveScreenshotToClipboard();
            }
        }

        public class ChangeTradingToolVisibilityHotkey : Hotkey
        {
            /// <summary>
            /// These three constants serve both as the hotkey ids and as the case labels in Action.
            /// Changing one value changes both together.
            /// </summary>
            private const string CHANGE_POSITIONS_VISIBILITY_ID = "CHANGE_POSITIONS_VISIBILITY_ID";
            private const string CHANGE_ORDERS_VISIBILITY_ID = "CHANGE_ORDERS_VISIBILITY_ID";
            private const string CHANGE_TRADES_VISIBILITY_ID = "CHANGE_TRADES_VISIBILITY_ID";

            public ChangeTradingToolVisibilityHotkey(HotkeyInformation hotkeyInfo) : base(hotkeyInfo) { }

            public override void Action(object sender)
            {
                if (!(sender is ChartPanel chartPanel)) return;

                // Information.Id, set by whichever factory built this instance, chooses the
                // command. An id that matches none of the constants reaches default, and the
                // hotkey does nothing.
                switch (Information.Id)
                {

                    case CHANGE_POSITIONS_VISIBILITY_ID:
                        chartPanel.chart.CommandProcessor.ExecuteCommand(new SetPositionsVisibilityChartCommand(chartPanel.chart));
                        break;
                    case CHANGE_ORDERS_VISIBILITY_ID:
                        chartPanel.chart.CommandProcessor.ExecuteCommand(new SetOrdersVisibilityChartCommand(chartPanel.chart));
                        break;
                    case CHANGE_TRADES_VISIBILITY_ID:
                        chartPanel.chart.CommandProcessor.ExecuteCommand(new SetTradesVisibilityChartCommand(chartPanel.chart));
                        break;
                    default:
                        break;
                }
            }

            /// <summary>
            /// Each factory pairs one constant id with its display name. Create instances through
            /// these factories so that Action can find a matching case.
            /// </summary>
            internal static Hotkey CreateChangePositionsVisibilityHotkey()
            {
                return new ChangeTradingToolVisibilityHotkey(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Toggle positions visibility"), CHANGE_POSITIONS_VISIBILITY_ID));
            }

            internal static Hotkey CreateChangeOrdersVisibilityHotkey()
            {
                return new ChangeTradingToolVisibilityHotkey(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Toggle orders visibility"), CHANGE_ORDERS_VISIBILITY_ID));
            }

            internal static Hotkey CreateChangeTradesVisibilityHotkey()
            {
                return new ChangeTradingToolVisibilityHotkey(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Toggle trades visibility"), CHANGE_TRADES_VISIBILITY_ID));
            }
        }

        public class OEQtyButtonByIndexHotkey : Hotkey
        {
            /// <summary>
            /// This index is zero-based. The display name adds 1 while the id uses the raw value,
            /// so index 0 becomes "OE qty button #1" with id "OEQtyButtonByIndexHotkey0".
            /// </summary>
            private int qtyButtonIndex;

            /// <summary>
            /// Sets GroupName to "Trading", which groups this hotkey apart from the chart hotkeys
            /// that set no group.
            /// </summary>
            public OEQtyButtonByIndexHotkey(int qtyButtonIndex) : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, $"{loc.key("OE qty button ")}#{qtyButtonIndex + 1}", $"{nameof(OEQtyButtonByIndexHotkey)}{qtyButtonIndex}") { GroupName = "Trading" })
            {
                this.qtyButtonIndex = qtyButtonIndex;
            }

            public override void Action(object sender)
            {
                base.Action(sender);
                try
                {
                    // The direct cast throws if oePlugin does not implement ISharedProperties, and
                    // the catch below logs that. A null oePlugin casts to null, so the ?. skips
                    // the call. The "ExecuteAction" property receives the zero-based button index.
                    if (!(sender is ChartPanel chartPanel))
                        return;
                    ((ISharedProperties)chartPanel.oePlugin)?.SetSharedPropertyValue("ExecuteAction", qtyButtonIndex);
                }
                catch (Exception ex)
                {
                    // Exceptions are logged and not rethrown, so a failure in the order-entry
                    // plugin stops at this hotkey.
                    Core.Instance.Loggers.Log(ex);
                }
            }
        }

        public class SetClusterVisibilityHotkey : Hotkey
        {
            /// <summary>
            /// Belongs to the "Volume Analysis" group and has no default key. Each press sends
            /// SetClusterVisibilityChartCommand.
            /// </summary>
            public SetClusterVisibilityHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("On/off cluster"), "On/off cluster") { GroupName = "Volume Analysis" })
            {

            }

            public override void Action(object sender)
            {
                base.Action(sender);
                try
                {
                    if (!(sender is ChartPanel chartPanel)) return;
                    chartPanel.chart.CommandProcessor.ExecuteCommand(new SetClusterVisibilityChartCommand(chartPanel.chart));
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }
        }

        public class SetStepProfileVisibilityHotkey : Hotkey
        {
            /// <summary>
            /// Unlike qtyButtonIndex, this index goes into both the display name and the id without
            /// an offset. Index 1 gives "On/off step profile #1" and id "On/off step profile1".
            /// </summary>
            private readonly int index;

            public SetStepProfileVisibilityHotkey(int index) : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, $"{loc.key("On/off step profile ")}#{index}", $"{"On/off step profile" + index}") { GroupName = "Volume Analysis" })
            {
                this.index = index;
            }

            public override void Action(object sender)
            {
                base.Action(sender);
                try
                {
                    if (!(sender is ChartPanel chartPanel)) return;
                    // Passes the stored index through, so each instance acts on its own step
                    // profile.
                    chartPanel.chart.CommandProcessor.ExecuteCommand(new SetStepProfileVisibilityChartCommand(chartPanel.chart, index));
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }
        }

        public class SetLeftProfileVisibilityHotkey : Hotkey
        {
            /// <summary>
            /// Same group and wiring as the cluster hotkey, sending
            /// SetLeftProfileVisibilityChartCommand.
            /// </summary>
            public SetLeftProfileVisibilityHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("On/off left profile"), "On/off left profile") { GroupName = "Volume Analysis" })
            {

            }

            public override void Action(object sender)
            {
                base.Action(sender);
                try
                {
                    if (!(sender is ChartPanel chartPanel)) return;
                    chartPanel.chart.CommandProcessor.ExecuteCommand(new SetLeftProfileVisibilityChartCommand(chartPanel.chart));
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }
        }

        public partial class SetRightProfileVisibilityHotkey : Hotkey
        {
            /// <summary>
            /// Sets up the right-profile hotkey in the "Volume Analysis" group with no default key,
            /// matching the left-profile one.
            /// </summary>
            public SetRightProfileVisibilityHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("On/off right profile"), "On/off right profile") { GroupName = "Volume Analysis" })
            {
            }
        }
    }
}

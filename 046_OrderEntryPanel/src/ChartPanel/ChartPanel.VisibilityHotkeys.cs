/*
 * Defines chart-panel hotkeys that toggle volume-analysis overlays, out-of-session history, price
 * levels and the collapsed state of positions and orders, plus a plugin title that appends the
 * current history aggregation and two linking scopes. Each hotkey's Action first runs the base
 * action, then acts only when the sender is a ChartPanel. It builds a command for that panel's
 * chart and hands it to the chart's command processor, or, for session history, to the chart's MVC
 * controller. Exceptions raised along the way are logged through Core and go no further. Each
 * hotkey constructor shown here registers with default key and modifier values.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Controller;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;
using TradingPlatform.PresentationLayer.Plugins.Services.SymbolsMapping;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis;
using TradingPlatform.PresentationLayer.Renderers.LadderView;

namespace ChartPanel;

public partial class ChartPanel : Plugin, IGetOrderParameters, IIndicatorSupportedPlugin, IAggregationSupportedPlugin, IDrawingToolSupportedPlugin, ISymbolsMappingDependency, ILinkable, ILinkingArgumentProvider, ILinkingArgumentHandler, ISupportGlobalRefreshAndReloadHistory
{
    public partial class SetRightProfileVisibilityHotkey : Hotkey
    {
        /// <summary>
        /// Sends the right-profile visibility command for the sender's chart, with null as the
        /// command's second argument, the same call shape as the time statistics and time histogram
        /// hotkeys.
        /// </summary>
        public override void Action(object sender)
        {
            base.Action(sender);
            try
            {
                // The as cast gives null for any sender that is not a ChartPanel, so the hotkey
                // then does nothing instead of throwing.
                ChartPanel chartPanel = sender as ChartPanel;
                if (chartPanel != null)
                {
                    chartPanel.chart.CommandProcessor.ExecuteCommand(new SetRightProfileVisibilityChartCommand(chartPanel.chart, null));
                }
            }
            catch (Exception exception)
            {
                // Any exception from building or running the command is logged here and does not
                // propagate to the caller of Action.
                Core.Instance.Loggers.Log(exception);
            }
        }
    }

    public class SetTimeStatisticsVisibilityHotkey : Hotkey
    {
        /// <summary>
        /// Passes the localization key and a fixed English name with default key and modifier
        /// values, and files the hotkey under the Volume Analysis group shared by the time, VWAP,
        /// time and sales and power trades hotkeys.
        /// </summary>
        public SetTimeStatisticsVisibilityHotkey()
            : base(new HotkeyInformation(default(NativeKey), default(NativeModifierKeys), loc.key("On/off time statistics"), "On/off time statistics")
            {
                GroupName = "Volume Analysis"
            })
        {
        }

        public override void Action(object sender)
        {
            base.Action(sender);
            try
            {
                ChartPanel chartPanel = sender as ChartPanel;
                if (chartPanel != null)
                {
                    chartPanel.chart.CommandProcessor.ExecuteCommand(new SetTimeStatisticsVisibilityChartCommand(chartPanel.chart, null));
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
        }
    }

    public class SetTimeHistogramVisibilityHotkey : Hotkey
    {
        public SetTimeHistogramVisibilityHotkey()
            : base(new HotkeyInformation(default(NativeKey), default(NativeModifierKeys), loc.key("On/off time histogram"), "On/off time histogram")
            {
                GroupName = "Volume Analysis"
            })
        {
        }

        public override void Action(object sender)
        {
            base.Action(sender);
            try
            {
                ChartPanel chartPanel = sender as ChartPanel;
                if (chartPanel != null)
                {
                    chartPanel.chart.CommandProcessor.ExecuteCommand(new SetTimeHistogramVisibilityChartCommand(chartPanel.chart, null));
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
        }
    }

    public class SetVwapVisibilityHotkey : Hotkey
    {
        /// <summary>
        /// VWAP slot number chosen at construction; it is forwarded unchanged to the visibility
        /// command on every press.
        /// </summary>
        private readonly int index;

        /// <summary>
        /// The index is built into both strings, so each slot gets its own hotkey: index 2 gives
        /// the localization key "On/off Vwap #2" and the name "On/off Vwap2", which has no space
        /// and no '#'.
        /// </summary>
        public SetVwapVisibilityHotkey(int index)
            : base(new HotkeyInformation(default(NativeKey), default(NativeModifierKeys), loc.key("On/off Vwap " + $"#{index}"), "On/off Vwap" + index)
            {
                GroupName = "Volume Analysis"
            })
        {
            this.index = index;
        }

        public override void Action(object sender)
        {
            base.Action(sender);
            try
            {
                ChartPanel chartPanel = sender as ChartPanel;
                if (chartPanel != null)
                {
                    chartPanel.chart.CommandProcessor.ExecuteCommand(new SetVwapVisibilityChartCommand(chartPanel.chart, index, null));
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
        }
    }

    public class SetTimeAndSalesVisibilityHotkey : Hotkey
    {
        public SetTimeAndSalesVisibilityHotkey()
            : base(new HotkeyInformation(default(NativeKey), default(NativeModifierKeys), loc.key("On/off time & sales"), "On/off time & sales")
            {
                GroupName = "Volume Analysis"
            })
        {
        }

        public override void Action(object sender)
        {
            base.Action(sender);
            try
            {
                ChartPanel chartPanel = sender as ChartPanel;
                if (chartPanel != null)
                {
                    // Unlike its sibling hotkeys, this one uses ShowTimeAndSalesChartCommand,
                    // built from the chart alone with no second argument.
                    chartPanel.chart.CommandProcessor.ExecuteCommand(new ShowTimeAndSalesChartCommand(chartPanel.chart));
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
        }
    }

    public class SetPowerTradesVisibilityHotkey : Hotkey
    {
        public SetPowerTradesVisibilityHotkey()
            : base(new HotkeyInformation(default(NativeKey), default(NativeModifierKeys), loc.key("On/off power trades"), "On/off power trades")
            {
                GroupName = "Volume Analysis"
            })
        {
        }

        public override void Action(object sender)
        {
            base.Action(sender);
            try
            {
                ChartPanel chartPanel = sender as ChartPanel;
                if (chartPanel != null)
                {
                    // Passes the integer 1 as the command's second argument where the other
                    // visibility commands pass null.
                    chartPanel.chart.CommandProcessor.ExecuteCommand(new SetPowerTradesVisibilityChartCommand(chartPanel.chart, 1));
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
        }
    }

    public class ToggleShowOutOfSessionHistoryHotkey : Hotkey
    {
        /// <summary>
        /// No GroupName is set here, unlike the Volume Analysis hotkeys above.
        /// </summary>
        public ToggleShowOutOfSessionHistoryHotkey()
            : base(new HotkeyInformation(default(NativeKey), default(NativeModifierKeys), loc.key("Toggle show out of session history"), "ToggleShowOutOfSessionHistory"))
        {
        }

        public override void Action(object sender)
        {
            base.Action(sender);
            try
            {
                ChartPanel chartPanel = sender as ChartPanel;
                if (chartPanel != null)
                {
                    // The null-conditional chain yields null when the chart or its model is
                    // missing, and the toggle is skipped in that case.
                    bool? showAllSessions = chartPanel.chart?.Model?.ShowAllSessions;
                    if (showAllSessions.HasValue)
                    {
                        // Goes through the MVC controller with a ShowAllSession command rather
                        // than the command processor, sending the inverted flag. For example, true
                        // sends false. Because HasValue was checked, the negated bool? boxes to a
                        // plain bool.
                        chartPanel.chart?.Controller?.ExecuteCommand((IMvcCommand<ModelDataType>)new ChartMvcCommand(ModelDataType.ShowAllSession), (object)(!showAllSessions));
                    }
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
        }
    }

    public class SetPriceLevelsVisibilityHotkey : Hotkey
    {
        public SetPriceLevelsVisibilityHotkey()
            : base(new HotkeyInformation(default(NativeKey), default(NativeModifierKeys), loc.key("Show/Hide Price levels"), "Show/Hide Price levels"))
        {
        }

        public override void Action(object sender)
        {
            base.Action(sender);
            try
            {
                ChartPanel chartPanel = sender as ChartPanel;
                if (chartPanel != null)
                {
                    // Sends the all-price-levels visibility command for the sender's chart, built
                    // from the chart alone.
                    chartPanel.chart.CommandProcessor.ExecuteCommand(new AllPriceLevelsVisibilityChartCommand(chartPanel.chart));
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
        }
    }

    public class CollapseAllPositionsAndOrdersHotkey : Hotkey
    {
        public CollapseAllPositionsAndOrdersHotkey()
            : base(new HotkeyInformation(default(NativeKey), default(NativeModifierKeys), loc.key("Collapse all positions & orders"), "Collapse all positions & orders"))
        {
        }

        public override void Action(object sender)
        {
            base.Action(sender);
            try
            {
                ChartPanel chartPanel = sender as ChartPanel;
                if (chartPanel != null)
                {
                    // Sends the collapse command for all positions and orders on the sender's
                    // chart, again built from the chart alone.
                    chartPanel.chart.CommandProcessor.ExecuteCommand(new CollapseAllPositionsOrdersChartCommand(chartPanel.chart));
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
        }
    }
}

/// <summary>
/// Plugin title that starts from the symbol-based title and adds the panel's current history
/// aggregation.
/// </summary>
internal class ChartPanelPluginTitle : SymbolInPluginTitle
{
    /// <summary>
    /// Despite its name, this field holds the ChartPanel itself, which is read on every Text
    /// access.
    /// </summary>
    private readonly ChartPanel chart;

    public override ICustomPluginTitleType Type => base.Type;

    public override string Text
    {
        get
        {
            string text = base.Text;
            // With no aggregation set, the base text is returned unchanged. Otherwise the
            // aggregation's string form is appended after one space, so a base text "ABC" becomes
            // "ABC " followed by that string.
            if (chart.CurrentHistoryAggregation != null)
            {
                text = text + " " + chart.CurrentHistoryAggregation;
            }
            return text;
        }
    }

    /// <summary>
    /// The cast selects the base constructor that takes an ICurrentSymbol, and the same panel is
    /// also kept for the aggregation lookup in Text.
    /// </summary>
    public ChartPanelPluginTitle(ChartPanel chart)
        : base((ICurrentSymbol)chart)
    {
        this.chart = chart;
    }
}

/// <summary>
/// Linking scope identified by the constant id "historyAggregation" with display name "History
/// aggregation", reporting false for IsEnabledByDefault.
/// </summary>
public class HistoryAggregationLinkingScope : LinkingScope
{
    public override string Id => "historyAggregation";

    public override string Name => "History aggregation";

    public override bool IsEnabledByDefault => false;
}
/// <summary>
/// Linking scope identified by the constant id "historyRange" with display name "History range",
/// also reporting false for IsEnabledByDefault.
/// </summary>
public class HistoryRangeLinkingScope : LinkingScope
{
    public override string Id => "historyRange";

    public override string Name => "History range";

    public override bool IsEnabledByDefault => false;
}

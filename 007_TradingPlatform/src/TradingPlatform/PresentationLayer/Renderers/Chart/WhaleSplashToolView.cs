/*
 * Draws a rectangle chart tool with a row of buttons under it that control a whale splash strategy
 * held by its WhaleSplashDataCacheTool: start or stop, a BTC percentage setting, a side menu, a
 * settings plugin and a log toggle. The first Draw call takes the chart, subscribes to its mouse
 * events and pushes settings to the data cache tool. Later position, percentage and side changes
 * push them again through ApplySettings. Mouse events go to every button unless the tool is being
 * moved or its symbol differs from the chart instrument.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using g;
using 넎;
using 냣;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class WhaleSplashToolView : RectangleToolView
    {
        /// <summary>
        /// Null until the first Draw; the mouse handlers are attached only after it is set, so they
        /// never see a null chart.
        /// </summary>
        private Chart chart;
        private 냣.ChartToolButton startStopButton;
        private 냣.ChartToolSettingButton percentageButton;
        private 냣.ChartToolMenuButton sideButton;
        private 냣.ChartToolButton settingsButton;
        private 냣.ChartToolButton logsButton;
        /// <summary>
        /// Toggled by the logs button; when true, Draw lists the strategy logs under the buttons.
        /// </summary>
        private bool showLogs;

        private ColorResource logsColor = new ColorResource();

        public WhaleSplashToolView(DataCacheTool dataCacheTool) : base(dataCacheTool)
        {
            startStopButton = new 냣.ChartToolButton() { IsActive = true };
            startStopButton.낿(OnStartStopClick);

            settingsButton = new 냣.ChartToolButton() { IsActive = true };
            settingsButton.낿(OnSettingsClick);

            // The percentage button builds its editor from CreatePercentageSetting and reports
            // edits to OnPercentageChanged.
            percentageButton = new 냣.ChartToolSettingButton() { SettingFactory = CreatePercentageSetting };
            percentageButton.낿(OnPercentageChanged);

            // Both caption updates check their button for null, so each must run after its button
            // is created to set any text. They also cast dataCacheTool to WhaleSplashDataCacheTool
            // without a check, so this view requires that tool type.
            UpdatePercentageText();

            sideButton = new 냣.ChartToolMenuButton() { MenuItemsFactory = CreateSideMenuItems };
            UpdateSideText();

            logsButton = new 냣.ChartToolButton() { IsActive = false, Text = qf.냶낲() };
            logsButton.낿(OnLogsClick);

            OnThemeChanged();

            // These handlers refresh the captions when the data cache tool's values change
            // elsewhere; Dispose detaches them.
            if (dataCacheTool is WhaleSplashDataCacheTool w) {
                w.BTCPercentageChanged += OnBTCPercentageChanged;
                w.SideChanged += OnSideChanged;
            }
        }

        private void ApplySettings()
        {
            // Settings are pushed only when the chart's main series has historical data, because
            // the aggregation period comes from it, along with the chart's symbol and account.
            if (dataCacheTool is WhaleSplashDataCacheTool w && chart.MainCashItemSeries != null && chart.MainCashItemSeries.CashItem != null && chart.MainCashItemSeries.CashItem.historicalData != null)
            {
                w.ApplySettings(chart.Model.Symbol, chart.Model.Account, chart.MainCashItemSeries.CashItem.historicalData.Aggregation.GetPeriod, ((WhaleSplashDataCacheTool)dataCacheTool).BTCPercentage);
            }
        }

        public override void Draw(System.Drawing.Graphics gr, ChartWindow window, ChartRendererDrawingAdvancedParams param)
        {
            // On the first paint, the view keeps the chart, gives it to the percentage button,
            // attaches mouse handlers and sends the initial settings.
            if (chart == null)
            {
                chart = param.EvnorixChart;
                percentageButton.Chart = chart;

                SubscribeToChart(chart);
                ApplySettings();
            }

            base.Draw(gr, window, param);

            // The caption is recomputed from the strategy state on every paint, so it tracks
            // starts and stops made elsewhere.
            if (StrategyIsStopped)
            {
                startStopButton.Text = qf.냴넊();
            }
            else
            {
                startStopButton.Text = qf.낒냣();
            }
            settingsButton.Text = qf.냴낓();

            // Buttons start at the rectangle's left edge, 20 pixels below the Y of its third
            // screen point. Each sits 5 pixels right of the previous one's client rectangle, so
            // their order here is their order on screen.
            var x = Math.Min(screenPoints[0][0], screenPoints[1][0]);
            var y = screenPoints[2][1];

            startStopButton.낿(gr, x, y + 20);
            percentageButton.낿(gr, startStopButton.ClientRectangle.Right + 5, y + 20);
            sideButton.낿(gr, percentageButton.ClientRectangle.Right + 5, y + 20);
            settingsButton.낿(gr, sideButton.ClientRectangle.Right + 5, y + 20);
            logsButton.낿(gr, settingsButton.ClientRectangle.Right + 5, y + 20);

            if (showLogs && dataCacheTool is WhaleSplashDataCacheTool w)
            {
                // Logs start 50 pixels below that Y with a header, then one line per entry 16
                // pixels apart, from the last entry in the list back to the first. With no
                // entries, a single message is drawn 18 pixels under the header.
                int height = y + 50; 
                gr.DrawString(qf.냴냃(), param.Font, logsColor.Brush, x, height);
                if (w.Logs.Count > 0)
                {
                    for (int i = w.Logs.Count - 1; i >= 0; --i)
                    {
                        height += 16;
                        gr.DrawString(w.Logs[i].Event, param.Font, logsColor.Brush, x, height);
                    }
                }
                else
                {
                    gr.DrawString(qf.냴냒(), param.Font, logsColor.Brush, x, height + 18);
                }
            }
        }

        private void SubscribeToChart(Chart targetChart)
        {
            if (targetChart == null)
                return;

            targetChart.MouseClick += OnChartMouseClick;
            targetChart.MouseMove += OnChartMouseMove;
            targetChart.MouseDown += OnChartMouseDown;
        }

        private void UnsubscribeFromChart(Chart targetChart)
        {
            if (targetChart == null)
                return;

            targetChart.MouseClick -= OnChartMouseClick;
            targetChart.MouseMove -= OnChartMouseMove;
            targetChart.MouseDown -= OnChartMouseDown;
        }

        /// <summary>
        /// Once the chart is known, every move or resize resends the settings.
        /// </summary>
        public override void ProcessNewPosition(ChartWindow window, double x, double y, ChartCashItemSeries cashItemSeries = null)
        {
            base.ProcessNewPosition(window, x, y, cashItemSeries);
            if (chart != null) {
                ApplySettings();
            }
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            startStopButton.낿();
            settingsButton.낿();
            logsButton.낿();
            percentageButton.낿();
            sideButton.낿();
            // Log text uses the theme's warning colour.
            logsColor.Color = Application.Instance.Themes.SelectedTheme.WarningColor;
        }

        private void OnChartMouseMove(object sender, ChartMouseNativeEventArgs e) {

            if (ShouldIgnoreMouse())
            {
                return;
            }

            startStopButton.낿(e);
            settingsButton.낿(e);
            logsButton.낿(e);
            ((냣.ChartToolButton)percentageButton).낿(e);
            sideButton.낿(e);
        }

        private void OnChartMouseDown(object sender, ChartMouseNativeEventArgs e) {

            if (ShouldIgnoreMouse())
            {
                return;
            }

            startStopButton.낭(e);
            settingsButton.낭(e);
            logsButton.낭(e);
            percentageButton.낭(e);
            sideButton.낭(e);
        }

        private void OnChartMouseClick(object sender, ChartMouseNativeEventArgs e) {

            if (ShouldIgnoreMouse())
            {
                return;
            }

            startStopButton.낒(e);
            settingsButton.낒(e);
            logsButton.낒(e);
            ((냣.ChartToolButton)percentageButton).낒(e);
            sideButton.낒(e);
        }

        private bool ShouldIgnoreMouse()
        {
            // Mouse input is ignored while the tool is being dragged, when it has no symbol, or
            // when its symbol is not the chart's instrument.
            return movement.IsMoving || (dataCacheTool ?.Symbol == null || !dataCacheTool.Symbol.Equals(chart.Instrument));
        }

        public override void Dispose()
        {
            if (dataCacheTool is WhaleSplashDataCacheTool w) {
                w.BTCPercentageChanged -= OnBTCPercentageChanged;
                w.SideChanged -= OnSideChanged;
            }

            // Detaching from the chart's mouse events stops a disposed view from reacting to them.
            UnsubscribeFromChart(chart);
            base.Dispose();
        }

        private void OnStartStopClick(냣.ChartToolButton button) {
            if (dataCacheTool is WhaleSplashDataCacheTool w && chart != null && w.whaleSplashStrategy != null)
            {
                // A stopped or never-started strategy gets the current settings and is run; a
                // strategy in any other state is stopped.
                if (w.whaleSplashStrategy.State == StrategyState.Stopped || w.whaleSplashStrategy.State == StrategyState.NotStarted)
                {
                    ApplySettings();
                    w.RunStrategy();
                }
                else
                {
                    w.StopStrategy();
                }
            }
        }

        private void OnSettingsClick(냣.ChartToolButton button) {
            if (dataCacheTool is WhaleSplashDataCacheTool w && chart != null && w.whaleSplashStrategy != null)
            {
                // Opens a plugin for the strategy, tagged with this chart's ID as the marker.
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                {
                    Name = qf.낤넁(),
                    Parameters = new PluginParameters(qf.낤넏(), w.whaleSplashStrategy).Add(qf.냵(), w.whaleSplashStrategy.Name + qf.냀냄()),
                    Marker = ChartID.ToString()
                });
            }
        }

        private bool StrategyIsStopped
        {
            get
            {
                // True only when the data cache tool holds a strategy in the Stopped or NotStarted
                // state; with no strategy this is false, so Draw uses the second caption.
                return dataCacheTool is WhaleSplashDataCacheTool w && w.whaleSplashStrategy != null &&
                    (w.whaleSplashStrategy.State == StrategyState.Stopped || w.whaleSplashStrategy.State == StrategyState.NotStarted);
            }
        }

        private void UpdatePercentageText()
        {
            if (percentageButton != null)
                percentageButton.Text = string.Format(loc.@_(qf.냴넇(), null, qf.냴낻()), ((WhaleSplashDataCacheTool)dataCacheTool).BTCPercentage);
        }

        private SettingItem CreatePercentageSetting()
        {
            // The editor runs from 0 to 100 in steps of 0.01 with two decimals, starting at the
            // current value.
            SettingItemDouble s = new SettingItemDouble(qf.냴냐(), ((WhaleSplashDataCacheTool)dataCacheTool).BTCPercentage, 0)
            {
                Minimum = 0,
                Maximum = 100,
                Increment = 0.01,
                DecimalPlaces = 2,
                UseTradingNumeric = true
            };

            return s;
        }

        private void OnPercentageChanged(object value)
        {
            // Non-double values and values equal to the current one are ignored, so settings are
            // resent only on a real change.
            if (value is double v)
            {
                if (!v.Equals(((WhaleSplashDataCacheTool)dataCacheTool).BTCPercentage)) {
                    ((WhaleSplashDataCacheTool)dataCacheTool).BTCPercentage = v;
                    UpdatePercentageText();
                    ApplySettings();
                }
            }
        }

        private void OnBTCPercentageChanged()
        {
            UpdatePercentageText();
        }

        private void OnSideChanged()
        {
            UpdateSideText();
        }

        private List<NativeMenuItem> CreateSideMenuItems()
        {
            // Tags 0 and 1 are the values OnSideMenuItemClick stores as the data cache tool's
            // Side.
            return new List<NativeMenuItem>()
            {
                new NativeMenuItem() { Text = loc.@_(qf.낭낟(), null, qf.냴낻()), Tag = 0, Action = OnSideMenuItemClick },
                new NativeMenuItem() { Text = loc.@_(qf.낭냆(), null, qf.냴낻()), Tag = 1, Action = OnSideMenuItemClick }
            };
        }

        private void OnSideMenuItemClick(NativeMenuItem item)
        {
            // Only int tags are accepted; any other tag leaves the side unchanged.
            if (item.Tag is int s)
            {
                ((WhaleSplashDataCacheTool)dataCacheTool).Side = s;
                UpdateSideText();
                ApplySettings();
            }
        }

        private void UpdateSideText()
        {
            if (sideButton != null)
            {
                // Side 0 gives the data cache tool the theme's buy colour, and any other value
                // gives it the sell colour.
                if (((WhaleSplashDataCacheTool)dataCacheTool).Side == 0)
                {
                    sideButton.Text = loc.@_(qf.낭낟(), null, qf.냴낻());
                    ((WhaleSplashDataCacheTool)dataCacheTool).Color = Application.Instance.Themes.SelectedTheme.BuyColor;
                }
                else
                {
                    sideButton.Text = loc.@_(qf.낭냆(), null, qf.냴낻());
                    ((WhaleSplashDataCacheTool)dataCacheTool).Color = Application.Instance.Themes.SelectedTheme.SellColor;
                }
            }
        }

        private void OnLogsClick(냣.ChartToolButton button)
        {
            // The button's active state mirrors showLogs.
            showLogs = !showLogs;
            logsButton.IsActive = showLogs;
        }
    }
}

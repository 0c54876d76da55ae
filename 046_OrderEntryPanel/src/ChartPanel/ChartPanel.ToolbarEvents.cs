/*
 * Handles the chart panel's top toolbar and its periodic timer. Toolbar clicks either flip panel
 * flags such as ShowOe, ShowSideBar and keyboard trading, or run chart commands through
 * chart.CommandProcessor. The time frame button opens a picker plugin whose callback applies the
 * chosen range and aggregation. OnAsyncTimer ticks the chart, makes the event trading button blink
 * while strikes are unavailable, and keeps asking for the Time & Sales, Power Trades and order
 * entry plugins by stored ID until each can be embedded. Trading and account lock changes switch
 * mouse trading off whenever core trading is not available.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.Presentation;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ChartProvider;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.SymbolsMapping;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;
using TradingPlatform.PresentationLayer.Utils;

namespace ChartPanel
{
    public partial class ChartPanel : Plugin, IGetOrderParameters, IIndicatorSupportedPlugin, IAggregationSupportedPlugin,
        IDrawingToolSupportedPlugin, ISymbolsMappingDependency, ILinkable, ILinkingArgumentProvider, ILinkingArgumentHandler, ISupportGlobalRefreshAndReloadHistory
    {
        protected void SymbolController_ValueChanged()
        {
            OnSymbolControllerValueChanged(symbolController.CurrentSymbol);
        }

        private void TfController_Click(ToolBarRendererBaseItem item)
        {
            // The lambda returns true, as the other InvokeAsync callbacks here do.
            Window.InvokeAsync(() =>
            {
                var itemRect = tfController.ClientRectangle;
                // The picker opens just under the clicked item, one pixel left of it and three
                // below its bottom edge, converted to screen coordinates. An item at x=40 with
                // bottom 24 gives (39, 27) before PointToScreen. It starts from the current
                // aggregation and model range, and the user's choice comes back through
                // TfCallback.
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                {
                    Name = "TimeFrameScreen",
                    Owner = this,
                    Parameters = new PluginParameters(
                        "PARAMETER", new TimeFrameParameters()
                        {
                            Aggregation = CurrentHistoryAggregation,
                            Range = chart.Model.Range,
                            OnSelectedValueCallback = TfCallback
                        }).Add("POSITION", topToolBarRenderer.PointToScreen(itemRect.X - 1, itemRect.Bottom + 3))
                });
                return true;
            });
        }

        private void TfCallback(HistoryAggregation aggregation, DateTimeRange defaultRange)
        {
            try
            {
                // Refresh is suspended while the range changes, and the finally clears the flag
                // even if SetRange throws. Without it the chart would stay suspended.
                chart.Controller.SuspendRefreshChart = true;
                chart.Model.SetRange(defaultRange);
            }
            finally
            {
                chart.Controller.SuspendRefreshChart = false;
            }

            // The aggregation is assigned only after refresh has been resumed, and the toolbar
            // background is flagged dirty so the time frame item is redrawn.
            CurrentHistoryAggregation = aggregation;
            topToolBarRenderer.BGisDirty();
        }
        private void RangeController_ValueChanged()
        {
            SelectHistoryRange();
        }

        private void StyleController_ValueChanged()
        {
            // Candle is the fallback when nothing is selected or the selected value is not a
            // ChartDrawingType.
            ChartDrawingType type = ChartDrawingType.Candle;

            if (styleController.SelectedItem?.Value is ChartDrawingType t)
                type = t;

            // Reselecting the current style does nothing, so no command runs and the buffer is not
            // redrawn.
            if (type == chart.Model.ChartDrawingType)
                return;

            chart.CommandProcessor.ExecuteCommand(new ChangeStyleChartCommand(chart, type));
            chart.RedrawBuffer();
        }

        private void ShowOeButton_Click(ToolBarRendererBaseItem item)
        {
            // The button's checked state is set from ShowOe so the two stay in step.
            ShowOe = !ShowOe;
            showQuickTradingToolbarButton.Checked = ShowOe;
        }

        private void OnMouseTradingButton_Click(ToolBarRendererBaseItem item)
        {
            chart.CommandProcessor.ExecuteCommand(new MouseTradingChartCommand(chart));
        }

        private void EnabledKeyBoardTradingButtonItem_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            EnabledKeyBoardTrading = !EnabledKeyBoardTrading;
        }

        private void EventTradingButtonItem_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            chart.EventTradingRenderer.Visible = !chart.EventTradingRenderer.Visible;
            UpdateEvenTradingButton();
        }

        private void UpdateEvenTradingButton()
        {
            // The glyph defaults to the theme's primary text color. Only the Unavailable branch
            // may change it to the warning color.
            Color errorColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;

            // Visibility follows EnableEventTrading alone, while Enabled and Checked depend on
            // strike availability below.
            eventTradingButtonViewController.Visible = EnableEventTrading;


            switch (chart.EventTradingRenderer.StrikesAvailabilityState)
            {
                case ChartEventTradingRendererStrikesAvailabilityState.Availale:
                    eventTradingButtonViewController.Enabled = true;
                    eventTradingButtonViewController.Checked = chart.EventTradingRenderer.Visible;
                    break;
                // While strikes are loading the button is disabled but still shows whether the
                // renderer is visible.
                case ChartEventTradingRendererStrikesAvailabilityState.Waiting:
                    eventTradingButtonViewController.Enabled = false;
                    eventTradingButtonViewController.Checked = chart.EventTradingRenderer.Visible;
                    break;
                // With no strikes the button stays clickable but unchecked. On ticks where
                // invertColor is true the glyph turns to the warning color, so it alternates with
                // primary text.
                case ChartEventTradingRendererStrikesAvailabilityState.Unavailable:
                    eventTradingButtonViewController.Enabled = true;
                    eventTradingButtonViewController.Checked = false;

                    if (invertColor)
                        errorColor = Application.Instance.Themes.SelectedTheme.WarningColor;
                    break;
            }

            // Normal, active and hover glyph colors all get the same value, so hovering or
            // pressing does not hide the blink. Any state not listed keeps its previous Enabled
            // and Checked.
            eventTradingButtonViewController.GlyphColor = eventTradingButtonViewController.GlyphActiveColor = eventTradingButtonViewController.glyphHoverColor = errorColor;

            topToolBarRenderer.BGisDirty();

        }
        public bool EnableEventTrading
        {
            get => enableEventTrading;
            set
            {
                // The setter passes the flag to the chart's renderer and then refreshes the button
                // to match.
                enableEventTrading = value;
                chart.EventTradingRenderer.Enabled = value;

                UpdateEvenTradingButton();
            }
        }


        private void OnQuickOEButton_Click(ToolBarRendererBaseItem item)
        {
            chart.CommandProcessor.ExecuteCommand(showQuickOeCommand);
        }

        void OnEndOfBarButton_Click(ToolBarRendererBaseItem item)
        {
            chart.CommandProcessor.ExecuteCommand(showEndOfBarCommand);
        }

        private void OnPlusButtonClick(ToolBarRendererBaseItem item)
        {
            ShowSideBar = !ShowSideBar;
        }
        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();
            chart?.TickAsync();
            sidebarManager?.UpdateButtonsEnability();
            // invertColor flips on every tick, so an unavailable button swaps colors each tick:
            // warning on one, primary text on the next. The refresh runs only in that state,
            // because other states do not depend on the flag.
            invertColor = !invertColor;
            if (chart != null && chart.EventTradingRenderer != null && chart.EventTradingRenderer.StrikesAvailabilityState == ChartEventTradingRendererStrikesAvailabilityState.Unavailable)
                UpdateEvenTradingButton();

            VolumeAnalisisBar?.Tick();
            UpdateButtons();

            // A restore ID is retried on each tick until the plugin is found and is past
            // Initialized. The callback clears the ID before queueing the embed on the window, so
            // later ticks stop asking. Requests wait until this panel itself is past Initialized.
            if (!string.IsNullOrEmpty(TimeSalesRestoreId) && PluginState > PluginState.Initialized)
            {
                Application.Instance.SendCommand(new ApplicationCommandGetPluginByID()
                {
                    ID = TimeSalesRestoreId,
                    CallerPlugin = this,
                    CommandCallback = (p) =>
                    {
                        if (p != null && ((Plugin)p).PluginState > PluginState.Initialized)
                        {
                            TimeSalesRestoreId = null;
                            Window.InvokeAsync(() =>
                            {
                                EmbedTimeSales(p);
                                return true;
                            });
                        }
                    }
                });
            }

            // The same retry pattern as Time & Sales, for the Power Trades plugin.
            if (!string.IsNullOrEmpty(PowerTradesRestoreId) && PluginState > PluginState.Initialized)
            {
                Application.Instance.SendCommand(new ApplicationCommandGetPluginByID()
                {
                    ID = PowerTradesRestoreId,
                    CallerPlugin = this,
                    CommandCallback = (p) =>
                    {
                        if (p != null && ((Plugin)p).PluginState > PluginState.Initialized)
                        {
                            PowerTradesRestoreId = null;
                            Window.InvokeAsync(() =>
                            {
                                EmbedPowerTrades(p);
                                return true;
                            });
                        }
                    }
                });
            }

            if (!string.IsNullOrEmpty(RestoreOeId) && PluginState > PluginState.Initialized)
            {
                Application.Instance.SendCommand(new ApplicationCommandGetPluginByID()
                {
                    ID = RestoreOeId,
                    CallerPlugin = this,
                    CommandCallback = (p) =>
                    {
                        // The same readiness test as above, written as an early return. A missing
                        // or not yet initialized plugin leaves RestoreOeId set for the next tick.
                        if (p == null || ((Plugin)p).PluginState <= PluginState.Initialized)
                        {
                            return;
                        }

                        RestoreOeId = null;
                        Window.InvokeAsync(() =>
                        {
                            EmbedOe(p);
                            return true;
                        });
                    }
                });
            }

            // The chart's own timer work runs last, after the button updates and the restore
            // requests.
            chart?.OnAsyncTimer();
        }


        public void RefreshHistory()
        {
            // RefreshChart is called without arguments here, while ReloadHistory passes true. The
            // panel exposes both for global refresh and reload.
            chart?.RefreshChart();
        }

        public void ReloadHistory()
        {
            chart?.RefreshChart(true);
        }

        private void Chart_OnContextMenuReady(NativeContextMenu nativeContextMenu)
        {
            // While mouse trading is on, the handler returns before ShowContextMenu, so this
            // handler shows no menu.
            if (IsMouseTradingEnabled)
            {
                return;
            }

            if (TryCreateTradingContextMenuItems(out List<NativeMenuItem> tradingMenuItem))
            {
                // Trading items are added only to menus tagged "MainWindow". Other menus are shown
                // unchanged, even when trading items could be created.
                if (nativeContextMenu.Tag != null && nativeContextMenu.Tag.ToString() == "MainWindow")
                {
                    int i = 0;
                    // The items keep their order at the top, followed by a separator. Two items
                    // land at indices 0 and 1, with the separator at 2.
                    foreach (var extraMenuItems in tradingMenuItem)
                    {
                        nativeContextMenu.Items.Insert(i++, extraMenuItems);
                    }

                    nativeContextMenu.Items.Insert(i, new NativeMenuSeparator());
                }
            }
            ShowContextMenu(nativeContextMenu);
        }

        private void Chart_OnClipboardTextReady(string text)
        {
            this.Window.ClipboardManager.SetTextToClipboard(text);
        }


        private void UpdateTradingStatus(TradingStatus status)
        {
            chart?.UpdateTradingStatus();

            // The decision uses Core.Instance.TradingStatus, not the status argument. Passing
            // false to the command turns mouse trading off rather than toggling it.
            if (Core.Instance.TradingStatus != TradingStatus.Avaliable && chart.MouseTradingEnabled)
            {
                chart.CommandProcessor.ExecuteCommand(new MouseTradingChartCommand(chart, false));
            }

            UpdateMouseTradingButton();
        }

        private void Instance_TradingLockedStatusChanged(TradingStatus obj)
        {
            UpdateTradingStatus(obj);
        }

        private void Instance_AccountLockedStatusChanged()
        {
            // Account lock changes reuse the same update. Because UpdateTradingStatus reads the
            // core status itself, the Avaliable value passed here does not decide the outcome.
            UpdateTradingStatus(TradingStatus.Avaliable);
        }

    }
}

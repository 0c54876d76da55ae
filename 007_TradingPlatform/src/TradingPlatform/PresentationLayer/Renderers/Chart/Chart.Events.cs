/*
 * Part of the Chart class that covers context-menu pieces, indicator-template commands, read-only
 * chart state and a set of request events. The menu helpers build items for copying the hovered
 * price and for listing instruments. The template handlers turn a clicked item's Tag into a
 * template name and pass it to the application in a command. Each event stores its handlers
 * through custom add/remove accessors, and a matching Call method raises it. The status Call
 * methods pass in a fresh ShowToolBarStatusEventArgs, let subscribers set Status, and return it.
 */
using System;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using static TradingPlatform.BusinessLayer.Indicator;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.DX.Themes;
using TradingPlatform.PresentationLayer.DX.Tools;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Indicators.Primitives;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Model;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.View;

    /// <summary>
    /// Represents a chart renderer that displays financial data in various formats.
    /// </summary>
    /// <remarks>This class provides the functionality to render a chart with multiple windows, handle mouse
    /// and keyboard interactions, and manage chart-related settings such as indicators, bar width, and right offset.
    /// It inherits from <see cref="ChartBase"/> and implements <see cref="ICustomizable"/> for extensibility.</remarks>
    public partial class Chart : ChartBase, ICustomizable, IScrollableChart, ICrosshairable, IMvcView<ModelDataType>, IChart

    {
        /// <summary>
        /// Rounds the hovered price in HoverWindow to Model.CurrentSymbolTickSize for both the
        /// displayed text and Tag, so the text and the value passed to CopyPriceToClipboard show
        /// the same number.
        /// </summary>
        private NativeMenuItem CreateStorageItem()
        {
            return new NativeMenuItem
            {
                Text = loc._("Store in clipboard: ") + Instrument.FormatPrice(Instrument.RoundPriceToTickSize(GetCurrentHoveredPrice(HoverWindow), Model.CurrentSymbolTickSize)),
                Tag = Instrument.RoundPriceToTickSize(GetCurrentHoveredPrice(HoverWindow), Model.CurrentSymbolTickSize),
                Action = CopyPriceToClipboard
            };
        }
        private NativeMenuItem CreateInstrumentItem(Symbol symbol)
        {
            // The expiration is printed in the round-trip "O" format only when it differs from
            // default(DateTime); otherwise the item shows the name, or "not set" when Name is
            // null. The entry is disabled when the symbol equals the chart's current Instrument.
            return new NativeMenuItem
            {
                Text = symbol.ExpirationDate != default
                   ? $"{symbol.Name} (Expire {symbol.ExpirationDate:O})"
                   : symbol.Name ?? "not set",
                Enabled = !symbol.Equals(Instrument),
                Action = e =>
                {

                }
            };
        }
        void Save(NativeMenuItem item)
        {
            // Takes the chart's current indicator settings and sends them in a save-template
            // command; the application handles the rest.
            var settings = GetIndicatorsSettings();

            var command = new ApplicationCommandSaveIndicatorsTemplate { IndicatorsSettings = settings };
            Application.Instance.SendCommand(command);
        }
        void Apply(NativeMenuItem item)
        {
            // Asks the application for the settings of the template named by item.Tag and routes
            // them to SaveTemplate; Load sends the same request but routes the reply to
            // LoadTemplate. A null Tag throws NullReferenceException at ToString.
            var command = new ApplicationCommandGetSettingsFromIndicatorsTemplate
            {
                TemplateName = item.Tag.ToString(),
                Callback = SaveTemplate,
            };
            Application.Instance.SendCommand(command);
        }
        void Load(NativeMenuItem item)
        {
            var command = new ApplicationCommandGetSettingsFromIndicatorsTemplate
            {
                TemplateName = item.Tag.ToString(),
                Callback = LoadTemplate,
            };
            Application.Instance.SendCommand(command);
        }

        void Rename(NativeMenuItem item)
        {
            // Rename and Delete pass only the template name taken from item.Tag, so the item must
            // carry that name.
            var command = new ApplicationCommandRenameIndicatorsTemplate { IndicatorsTemplateName = item.Tag.ToString() };
            Application.Instance.SendCommand(command);
        }
        void Delete(NativeMenuItem item)
        {
            var command = new ApplicationCommandDeleteIndicatorsTemplate { IndicatorsTemplateName = item.Tag.ToString() };
            Application.Instance.SendCommand(command);
        }

        /// <summary>
        /// Unique identifier of a chart object.
        /// </summary>
        public string ID
        {
            get
            {
                return ChartID.ToString();
            }
        }

        /// <summary>
        /// Allows a programmer to get all child windows of the parent chart window.
        /// </summary>
        public IChartWindow[] Windows
        {
            get
            {
                // ToArray copies the current windows into a new array, so adding or removing
                // windows later does not change an array a caller already holds.
                var result = windowsContainer.Windows.ToArray();
                return result;
            }
        }

        /// <summary>
        /// Displays the number of candles that can be displayed at once in the main chart window of this chart. It changes after a chart template is loaded or after a user actions result in the number of candles changing.
        /// </summary>
        public int BarsWidth
        {
            get
            {
                // Returns 0 once disposal has begun, without reading MainWindow.
                if (GoingToDispose)
                    return 0;
                // The int cast truncates toward zero, so an XScale of 87.9 reports 87.
                return (int)MainWindow.XScale;
            }
        }

        /// <summary>
        /// Main candle window of the chart
        /// </summary>
        IChartWindow IChart.MainWindow
        {
            get
            {
                return MainWindow;
            }
        }

        /// <summary>
        /// Right offset of the main chart window of this chart.
        /// </summary>
        public int RightOffset
        {
            get
            {
                if (GoingToDispose)
                    return 0;

                // With no main series there is no count to compare against, so the offset is 0.
                if (this.MainCashItemSeries == null)
                    return (0);

                // Computes mainWindow.i1 minus the FIndexList count plus one, floored at 0: with
                // i1 = 104 and 100 entries the offset is 5; with i1 = 90 the raw value is -9 and
                // the result is 0.
                return (Math.Max((this.windowsContainer.mainWindow.i1 - this.MainCashItemSeries.FIndexList.Count) + 1, 0));
            }
        }

        /// <summary>
        /// When using crosshair tool in a chart, displays the value of tick size of the instrument of the chart.
        /// </summary>
        public double TickSize
        {
            get
            {
                // Yields NaN when Model is null, so callers must test with double.IsNaN rather
                // than compare to a number.
                return Model?.CurrentSymbolTickSize ?? Double.NaN;
            }
        }




        /// <summary>
        /// Determines whether mouse trading is enabled for the terminal. That is if orders (comparable with CreateNewOrder()) can be created via interactions with the mouse.
        /// </summary>
        public bool MouseTradingEnabled
        {
            get
            {
                return EvnorixChartTradingToolsRenderer.MouseTradeEnabled;
            }
            set
            {
                // The requested value is kept only while Core reports TradingStatus.Connected;
                // setting true while disconnected stores false.
                if (Core.Instance.TradingStatus == TradingStatus.Connected)
                    EvnorixChartTradingToolsRenderer.MouseTradeEnabled = value;
                else
                    EvnorixChartTradingToolsRenderer.MouseTradeEnabled = false;
                // Raises MouseTradingEnabledChanged on every set, even when the stored value is
                // unchanged or was forced to false.
                낒냠낤?.Invoke();
            }
        }


        /// <summary>
        /// Event that happens when the MouseTradingEnabled property of the chart is changed
        /// </summary>
        public event Action MouseTradingEnabledChanged
        {
            // Handlers go into a delegate field that the setter above invokes; the events below
            // follow the same pattern with their own fields.
            add { 낒냠낤 += value; }
            remove { 낒냠낤 -= value; }
        }

        /// <summary>
        /// These request events carry no logic of their own: each matching Call method only invokes
        /// its delegate, and subscribers do the work.
        /// </summary>
        public event Action SymbolChangingRequested
        {
            add { 낒냠냭 += value; }
            remove { 낒냠냭 -= value; }
        }

        public event Action AggregationChangingRequested
        {
            add { 낒냠너 += value; }
            remove { 낒냠너 -= value; }
        }
        public event Action IndicatorLookupRequested
        {
            add { 낒냠난 += value; }
            remove { 낒냠난 -= value; }
        }
        public event Action<string> SettingsRequested
        {
            add { 낒냠냣 += value; }
            remove { 낒냠냣 -= value; }
        }
        public event Action<string> VASettingsRequested
        {
            add { 낒냠넎 += value; }
            remove { 낒냠넎 -= value; }
        }
        public event Action ObjectManagerRequested
        {
            add { 낒냠냤 += value; }
            remove { 낒냠냤 -= value; }
        }
        public event Action ShowToolbarRequested
        {
            add { 낒냠냡 += value; }
            remove { 낒냠냡 -= value; }
        }
        public event Action ShowTradingToolbarRequested
        {
            add { 낒냠낙 += value; }
            remove { 낒냠낙 -= value; }
        }
        public event Action ShowObjectsToolbarRequested
        {
            add { 낒냠낗 += value; }
            remove { 낒냠낗 -= value; }
        }
        public event Action ShowVAToolbarRequested
        {
            add { 낒냠냕 += value; }
            remove { 낒냠냕 -= value; }
        }
        public event Action ShowTimeSalesRequested
        {
            add { 낒냠냀 += value; }
            remove { 낒냠냀 -= value; }
        }
        /// <summary>
        /// The bool argument is the state passed to CallOnTimeAndSalesAllowBarSelectChanged.
        /// </summary>
        public event Action<bool> OnTimeAndSalesAllowBarSelectChanged
        {
            add { 낒냠냞 += value; }
            remove { 낒냠냞 -= value; }
        }
        /// <summary>
        /// The two bools are the state and clear values passed to
        /// CallOnPowerTradesVisibilityChanged.
        /// </summary>
        public event Action<bool, bool> OnPowerTradesVisibilityChanged
        {
            add { 낒냠냼 += value; }
            remove { 낒냠냼 -= value; }
        }
        /// <summary>
        /// Handlers of the status events get a shared args object and report through its Status
        /// property.
        /// </summary>
        public event Action<ShowToolBarStatusEventArgs> ShowToolbarStatusRequested
        {
            add { 낒냠넄 += value; }
            remove { 낒냠넄 -= value; }
        }
        public event Action<ShowToolBarStatusEventArgs> ShowVAToolbarStatusRequested
        {
            add { 낒냠냮 += value; }
            remove { 낒냠냮 -= value; }
        }
        public event Action<ShowToolBarStatusEventArgs> ShowTimeSalesStatusRequested
        {
            add { 낒냠냴 += value; }
            remove { 낒냠냴 -= value; }
        }
        public event Action<ShowToolBarStatusEventArgs> ShowTradingToolbarStatusRequested
        {
            add { 낒냠냖 += value; }
            remove { 낒냠냖 -= value; }
        }
        public event Action<ShowToolBarStatusEventArgs> ShowObjectsToolbarStatusRequested
        {
            add { 낒냠냄 += value; }
            remove { 낒냠냄 -= value; }
        }
        public event Action OnRangeChanged
        {
            add { 낒냠냋 += value; }
            remove { 낒냠냋 -= value; }
        }
        public event Action ExportScreenRequested
        {
            add { 낒냠낟 += value; }
            remove { 낒냠낟 -= value; }
        }

        public void CallOnTimeAndSalesAllowBarSelectChanged(bool state)
        {
            낒냠냞?.Invoke(state);
        }

        /// <summary>
        /// When clear is omitted, subscribers receive true as the second argument.
        /// </summary>
        public void CallOnPowerTradesVisibilityChanged(bool state, bool clear = true)
        {
            낒냠냼?.Invoke(state, clear);
        }

        public void CallOnRangeChanged()
        {
            낒냠냋?.Invoke();
        }

        public void CallObjectManagerRequested()
        {
            낒냠냤?.Invoke();
        }

        public void CallSymbolChangingRequested()
        {
            낒냠냭?.Invoke();
        }

        public void CallAggregationChangingRequested()
        {
            낒냠너?.Invoke();
        }

        public void CallIndicatorLookupRequested()
        {
            낒냠난?.Invoke();
        }

        /// <summary>
        /// The group string is forwarded to handlers; it defaults to "View" here and to "General"
        /// for the VA settings request.
        /// </summary>
        public void CallSettingsRequested(string group = "View")
        {
            낒냠냣?.Invoke(group);
        }

        public void CallVASettingsRequested(string group = "General")
        {
            낒냠넎?.Invoke(group);
        }

        public void CallShowToolbarRequested()
        {
            낒냠냡?.Invoke();
        }

        /// <summary>
        /// Only code in the same assembly can raise the trading and objects toolbar requests.
        /// </summary>
        internal void CallShowTradingToolbarRequested()
        {
            낒냠낙?.Invoke();
        }
        internal void CallShowObjectsToolbarRequested()
        {
            낒냠낗?.Invoke();
        }

        public void CallShowVAToolbarRequested()
        {
            낒냠냕?.Invoke();
        }

        public void CallShowTimeSalesRequested()
        {
            낒냠냀?.Invoke();
        }

        public bool CallShowTollbarStatusRequested()
        {
            // All subscribers receive the same args object, so the last one to set Status decides
            // the result. With no subscriber the method returns Status as a new args instance
            // holds it.
            var args = new ShowToolBarStatusEventArgs();
            낒냠넄?.Invoke(args);
            return args.Status;
        }

        public bool CallShowVATollbarStatusRequested()
        {
            var args = new ShowToolBarStatusEventArgs();
            낒냠냮?.Invoke(args);
            return args.Status;
        }
        /// <summary>
        /// Internal counterpart for the trading toolbar, with the same last-writer-wins result as
        /// the public status queries.
        /// </summary>
        internal bool CallShowTradingToollbarStatusRequested()
        {
            var args = new ShowToolBarStatusEventArgs();
            낒냠냖?.Invoke(args);
            return args.Status;
        }
        internal bool CallShowObjectsToollbarStatusRequested()
        {
            var args = new ShowToolBarStatusEventArgs();
            낒냠냄?.Invoke(args);
            return args.Status;
        }

        public bool CallShowTimeSalesStatusRequested()
        {
            var args = new ShowToolBarStatusEventArgs();
            낒냠냴?.Invoke(args);
            return args.Status;
        }

        public void CallExportScreenRequested()
        {
            낒냠낟?.Invoke();
        }

        protected override bool NeedDisplayContextMenu(NativeMouseEventArgs e)
        {
            // Suppresses the menu when the pointer moved more than 5 pixels on either axis from
            // 낒냠냎. With 낒냠냎 at (100,100), a release at (104,103) falls through to the base check,
            // while one at (107,100) returns false.
            if (Math.Abs(e.X - 낒냠냎.X) > 5
                || (Math.Abs(e.Y - 낒냠냎.Y) > 5))
                return false;
            return base.NeedDisplayContextMenu(e);
        }


        /// <summary>
        /// Updates trading status of all chart renderer's.
        /// </summary>
        public void UpdateTradingStatus()
        {
            // Each renderer is updated only when it exists, so a chart with neither renderer does
            // nothing here.
            if (QuickOERenderer != null)
                QuickOERenderer.UpdateTradingStatus();
            if (EndofBarRenderer != null)
                EndofBarRenderer.UpdateTradingStatus();
        }
    }
}

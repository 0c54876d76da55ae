/*
 * Registers the Time & Sales panel with the platform and adds symbol linking on top of the
 * inherited TimeAndSales behaviour. GetInfo supplies the registration metadata, and Hotkeys
 * exposes two hotkeys defined by the base class. Initialize registers LinkingPluginService after
 * base initialization. From then on, each symbol change is published to linked panels, and
 * LinkingState and LinkingStateChanged forward to that service. Those two members rely on
 * Initialize having run first; the null-forgiving operator only silences the compiler's null
 * warning and adds no check.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;

namespace TimeAndSalesPanel
{
    /// <summary>
    /// Displays time and sales panel where historical ticks are represented with Time, Price and Volume columns.
    /// </summary>
    public class TimeAndSalesPanel : TimeAndSales, ILinkable
    {
        #region Static

        /// <summary>
        /// WindowParameters copies the standard panel parameters with a with-expression, changing
        /// only AllowDrop and BrowserUsageType.
        /// </summary>
        public static PluginInfo GetInfo() =>
           new()
           {
               Name = "TimeAndSalesPanel",
               Title = loc.key("Time & Sales"),
               Group = PluginGroup.Panels,
               ShortName = "T&S",
               SortIndex = 30,
               WindowParameters = NativeWindowParameters.Panel with { AllowDrop = true, BrowserUsageType = BrowserUsageType.Offline },
               HelpURL = "https://help.tradingdesk.example/analytics-panels/time-and-sales",
               CustomProperties = new Dictionary<string, object>() { { "SYMBOL_PROVIDER", true }, { "ALLOW_MANUAL_CREATION", true } }
           };


        public static List<Hotkey> Hotkeys { get; } = [TimeAndSales.TimeAndSalesHotkey.ClearAllHotkey(), TimeAndSales.TimeAndSalesHotkey.AggregateTradesHotkey()];
        #endregion Static

        public override void Initialize()
        {
            base.Initialize();
            RegisterService<LinkingPluginService>();
        }

        #region Events and methods (private)

        /// <summary>
        /// The base handling runs first, and then the panel's current Symbol is published under the
        /// Symbol linking scope.
        /// </summary>
        private protected override void SymbolController_ValueChanged()
        {
            base.SymbolController_ValueChanged();
            this.PublishLinking(LinkingScope.Symbol, Symbol);
        }

        #endregion Events and methods (private)

        #region Linking 

        public LinkingState LinkingState => GetService<LinkingPluginService>()!.LinkingState;

        /// <summary>
        /// Handlers are attached to and detached from the service's own event, so this panel keeps
        /// no handler list of its own.
        /// </summary>
        public event EventHandler<LinkingEntityEventArgs> LinkingStateChanged
        {
            add => GetService<LinkingPluginService>()!.LinkingStateChanged += value;
            remove => GetService<LinkingPluginService>()!.LinkingStateChanged -= value;
        }

        #endregion
    }
}

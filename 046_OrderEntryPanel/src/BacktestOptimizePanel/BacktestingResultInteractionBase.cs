/*
 * Base for a backtest run that a panel can start, stop, speed up or step through, holding the
 * backtest result and the connection used to simulate it. Derived classes supply the progress
 * values and the start, stop and visualization logic, while the base builds a context menu that
 * opens trading panels for each simulated symbol. Every symbol is looked up through the current
 * connection, so the menu has entries only while a connection is set.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;

namespace BacktestOptimizePanel
{
    internal abstract class BacktestingResultInteractionBase
    {
        /// <summary>
        /// Raised with a text message when a run fails.
        /// </summary>
        public Action<string> Error;

        protected readonly BacktestResult backtestResult;
        /// <summary>
        /// Set by the derived class while a run is active; GetMenuItems relies on it to resolve the
        /// simulated symbols.
        /// </summary>
        protected Connection currentBacktesterConnection;

        public abstract float CurrentProgressValuePercent { get; }
        public abstract DateTime CurrentProgressValueDate { get; }
        public abstract bool IsVisualizationActive { get; }
        public BactestingIteractionOptions bactestingIteractionOptions { get; protected set; }

        public BacktestingResultInteractionBase(BacktestResult backtestResult)
        {
            this.backtestResult = backtestResult;
        }

        public abstract void Start();
        public abstract void Stop();
        /// <summary>
        /// Both are no-ops by default, for runs that do not support speed control or stepping.
        /// </summary>
        public virtual void ChangeSpeed(EmulatorBasedHelper.CustomRequests.SetHistoryPlayerSpeedRequest currentSpeed) { }
        public virtual void MakeStep() { }
        public abstract NativeContextMenu GetVisualizationMenu();

        /// <summary>
        /// Gives one entry per environment symbol that resolves on the current connection; symbols
        /// that resolve to null are left out. The query is lazy, so the lookups run when the caller
        /// enumerates it. Without a connection the result is empty.
        /// </summary>
        protected IEnumerable<NativeMenuItem> GetMenuItems()
        {
            if (currentBacktesterConnection == null)
                return Array.Empty<NativeMenuItem>();
            
            return backtestResult.backtestingEnvironment.SymbolItems
                .Select(x => x.UniqueId)
                .Select(x => Core.Instance.GetSymbol(new GetSymbolRequestParameters() { SymbolId = x }, currentBacktesterConnection.Id))
                .Where(x => x != null)
                .Select(x => new NativeMenuItem()
                {
                    Text = x.Name,
                    Items = GetItemsForSymbolItem(x)
                });
        }

        /// <summary>
        /// Builds the submenu for one symbol. Most entries open a panel with only the symbol. The
        /// chart also gets the backtest start as "From". Account performance gets the From–To range
        /// and the symbol's default account.
        /// </summary>
        private List<NativeMenuItem> GetItemsForSymbolItem(Symbol simulatedSymbol)
        {
            var res = new List<NativeMenuItem>
            {
                new NativeMenuItem()
                {
                    Text = loc._("Chart"),
                    Action = x =>
                    {
                        Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                        {
                            Name = "ChartPanel",
                            Parameters = new PluginParameters("From", backtestResult.backtestingEnvironment.From)
                                .Add("SYMBOL", simulatedSymbol)
                        });
                    }
                },
            
                CreateMenuItem("LadderViewPanel", loc._("DOM Trader"), simulatedSymbol),
                CreateMenuItem("MarketDepthPanel", loc._("Market Depth"), simulatedSymbol),
                CreateMenuItem("TimeAndSalesPanel", loc._("Time & Sales"), simulatedSymbol),
                new NativeMenuItem()
                {
                    Text = loc._("Account performance"),
                    Action = x =>
                    {
                        Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                        {
                            Name = "AccountPerformancePanel",
                            Parameters = new PluginParameters(
                                    "range",
                                    new DateTimeRange(backtestResult.backtestingEnvironment.From, backtestResult.backtestingEnvironment.To)
                                ).Add("ACCOUNT", simulatedSymbol.GetDefaultAccount())
                        });
                    }
                },
                CreateMenuItem("DomSurfacePanel", loc._("DOM surface"), simulatedSymbol),
                CreateMenuItem("TPOChartPanel", loc._("TPO Chart"), simulatedSymbol),
                CreateMenuItem("SymbolDetailsPanel", loc._("Symbol Info"), simulatedSymbol)
            };

            return res;
        }

        /// <summary>
        /// Each item opens the named panel with the given symbol; the callback sets the current
        /// account only if the opened plugin is the account performance panel and supports
        /// ICurrentAccount.
        /// </summary>
        private static NativeMenuItem CreateMenuItem(string panelName, string title, Symbol symbol)
        {
            return new NativeMenuItem()
            {
                Text = title,
                Action = x => Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                {
                    Name = panelName,
                    Parameters = new PluginParameters("SYMBOL", symbol),
                    CommandCallback = plugin =>
                    {
                        if (plugin.Name == "AccountPerformancePanel" && plugin is ICurrentAccount currentAccount)
                            currentAccount.CurrentAccount = symbol.GetDefaultAccount();
                    }
                })
            };
        }
    }
}

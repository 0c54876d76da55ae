/*
 * Renders one symbol row of the locked environment view from the symbol_item_locked template,
 * showing the symbol, its connection name and an action button. Clicking the button asks
 * backtestStarter for the simulated counterpart of the row's original symbol. If there is one, a
 * context menu opens at the row's centre, and each menu item opens a panel for that simulated
 * symbol. Child element ids are this row's ElementId plus a suffix, which keeps the controls of
 * different rows apart in the same page.
 */
using HistoryData;
using MarketReplayPanel.Business;
using SimulationEnvironmentControls.Models;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using SymboltemMarketReplay = SimulationEnvironmentControls.Models.SymboltemMarketReplay;

namespace MarketReplayPanel.ViewControllers
{
    internal sealed class SymbolItemLockedViewController : TemplateViewController
    {
        private readonly SymboltemMarketReplay symbolItem;
        private ButtonViewController actionButtonViewController;
        private readonly IPlayerParams backtestStarter;

#pragma warning disable CS8618
        /// <summary>
        /// Passes null as the third base argument; the child button is created in OnInitialize,
        /// hence the suppressed nullable warning.
        /// </summary>
        public SymbolItemLockedViewController(IHtmlBindable bindedObject, SymboltemMarketReplay symbolItem, IPlayerParams backtestStarter)
            : base(bindedObject, "symbol_item_locked", null)
#pragma warning restore CS8618
        {
            this.symbolItem = symbolItem;
            this.backtestStarter = backtestStarter;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            // The ":action" suffix ties the button to this row's template instance.
            this.actionButtonViewController = new ButtonViewController(BindedObject, ElementId + ":action");
            this.actionButtonViewController.Initialize();
            this.actionButtonViewController.Click += ActionButtonViewController_Click;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            // Looks the connection up by id among all connections; when none matches, the label
            // reads "<symbol name> - none".
            var connection = Core.Instance.Connections.All.FirstOrDefault(x => x.Id == this.symbolItem.Symbol.ConnectionId);
            this.BindedObject.UpdateHtml(this.ElementId + ":symbol", HtmlAction.Inner, this.symbolItem.Symbol.Name + " - " + (connection?.Name ?? "none"));
            this.actionButtonViewController.Populate();
        }

        /// <summary>
        /// Mirrors the row's enabled state onto its only child control.
        /// </summary>
        protected override void UpdateEnability()
        {
            this.actionButtonViewController.Enabled = this.Enabled;
        }

        #region Event handling

        private void ActionButtonViewController_Click(object sender, System.EventArgs e)
        {
            var sym = this.backtestStarter.GetSimulatedSymbolByOriginal(this.symbolItem);
            // When no simulated symbol exists for this item, no menu is shown.
            if (sym == null)
                return;

            this.ShowContextMenuWithPanels(sym);
        }

        /// <summary>
        /// Builds eight menu items with fixed panel names. Chart and TPO Chart also pass
        /// backtestStarter.From under "From". Account performance passes a DateTimeRange from From
        /// to To plus the account returned by GetDefaultAccount(null). The other five pass only
        /// "SYMBOL".
        /// </summary>
        private void ShowContextMenuWithPanels(Symbol simulatedSymbol)
        {
            var rectangle = this.Bounds;
            // Centre of the row's bounds, e.g. X=100, Y=40, Width=200, Height=30 gives (200, 55);
            // integer division drops the half pixel of an odd width or height.
            var position = new Point(rectangle.X + rectangle.Width / 2, rectangle.Y + rectangle.Height / 2);
            // Each item's Action is a lambda that runs when the item is chosen, so
            // backtestStarter.From and To are read at that moment rather than when the menu is
            // built, while simulatedSymbol is the value passed in here.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "ContextMenuPlugin",
                Parameters = new PluginParameters("PARAMETER", new NativeContextMenu() { Position = position, Items = new List<NativeMenuItem>() {
                    new NativeMenuItem() { Text = loc._("Chart"), Action = x => Application.Instance.SendCommand(
                        new ApplicationCommandOpenPlugin()
                        {
                            Name = "ChartPanel",
                            Parameters = new PluginParameters("From", this.backtestStarter.From).Add("SYMBOL", simulatedSymbol)
                        })
                    },
                    new NativeMenuItem() { Text = loc._("DOM Trader"), Action = x => Application.Instance.SendCommand(
                        new ApplicationCommandOpenPlugin()
                        {
                            Name = "LadderViewPanel",
                            Parameters = new PluginParameters("SYMBOL", simulatedSymbol)
                        })
                    },
                    new NativeMenuItem() { Text = loc._("Market Depth"), Action = x => Application.Instance.SendCommand(
                        new ApplicationCommandOpenPlugin()
                        {
                            Name = "MarketDepthPanel",
                            Parameters = new PluginParameters("SYMBOL", simulatedSymbol)
                        })
                    },
                    new NativeMenuItem() { Text = loc._("Time & Sales"), Action = x => Application.Instance.SendCommand(
                        new ApplicationCommandOpenPlugin()
                        {
                            Name = "TimeAndSalesPanel",
                            Parameters = new PluginParameters("SYMBOL", simulatedSymbol)
                        })
                    },
                    new NativeMenuItem() { Text = loc._("Account performance"), Action = x => Application.Instance.SendCommand(
                        new ApplicationCommandOpenPlugin()
                        {
                            Name = "AccountPerformancePanel",
                            Parameters = new PluginParameters("range", new DateTimeRange(this.backtestStarter.From, this.backtestStarter.To))
                            .Add("ACCOUNT", simulatedSymbol.GetDefaultAccount(null))
                        })
                    },
                    new NativeMenuItem() { Text = loc._("DOM surface"), Action = x => Application.Instance.SendCommand(
                        new ApplicationCommandOpenPlugin()
                        {
                            Name = "DomSurfacePanel",
                            Parameters = new PluginParameters("SYMBOL", simulatedSymbol)
                        })
                    },
                    new NativeMenuItem() { Text = loc._("TPO Chart"), Action = x => Application.Instance.SendCommand(
                        new ApplicationCommandOpenPlugin()
                        {
                            Name = "TPOChartPanel",
                            Parameters = new PluginParameters("From", this.backtestStarter.From).Add("SYMBOL", simulatedSymbol)
                        })
                    },
                    new NativeMenuItem() { Text = loc._("Symbol Info"), Action = x => Application.Instance.SendCommand(
                        new ApplicationCommandOpenPlugin()
                        {
                            Name = "SymbolDetailsPanel",
                            Parameters = new PluginParameters("SYMBOL", simulatedSymbol)
                        })
                    }
                } }
            )
            });
        }

        #endregion
    }
}

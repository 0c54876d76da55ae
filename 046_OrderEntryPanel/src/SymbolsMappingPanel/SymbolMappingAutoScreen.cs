/*
 * Provides a dialog that automatically matches a list of symbols against a chosen connected
 * connection and creates symbol maps from the results. Populate takes the symbols from the
 * "SYMBOL" parameter and fills the connection drop-down. Add runs ProcessAutoMapping on a
 * background task, and its progress callback writes "i / n" onto the Add button through
 * Window.Invoke. When the callback reports completion, the window closes. Closing the window
 * cancels the shared token, which stops the worker between symbols.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace SymbolsMappingPanel
{
    public sealed class SymbolMappingAutoScreen : Plugin
    {
        private DropDownViewController dropDownConnection;
        private LabelViewController labelDescription;
        private ButtonViewController buttonAdd, buttonCancel;

        /// <summary>
        /// Null until Populate receives a List&lt;Symbol&gt; under "SYMBOL"; while it is null, Add
        /// does nothing.
        /// </summary>
        private List<Symbol> symbols;

        /// <summary>
        /// Created on each Add run; OnWindowClose cancels and disposes it, and it stays null if Add
        /// never ran.
        /// </summary>
        private CancellationTokenSource cts;

        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = nameof(SymbolMappingAutoScreen),
                Title = "Auto-matching settings",
                FolderName = nameof(SymbolsMappingPanel),
                TemplateName = $"{nameof(SymbolMappingAutoScreen)}.html",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    HeaderVisible = true,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.ScreenCenterElseLastWindowCenter,
                }
            };
        }

        public override Size DefaultSize => new(251, 200);

        #region Initialize

        public override void Initialize()
        {
            base.Initialize();

            // Each controller is bound to the template element with the given id and must be
            // initialized before Populate or Localize touch it.
            this.dropDownConnection = new DropDownViewController(this.Window.Browser, "connection");
            this.dropDownConnection.Initialize();
            this.labelDescription = new LabelViewController(this.Window.Browser, "description");
            this.labelDescription.Initialize();
            this.buttonAdd = new ButtonViewController(this.Window.Browser, "add_button");
            this.buttonAdd.Initialize();
            this.buttonAdd.Click += this.ButtonAdd_Click;
            this.buttonCancel = new ButtonViewController(this.Window.Browser, "cancel_button");
            this.buttonCancel.Initialize();
            this.buttonCancel.Click += this.ButtonCancel_Click;
        }
        #endregion Initialize

        #region Populate

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // Reset first so that a repeated Populate without a "SYMBOL" list leaves nothing to
            // map.
            this.symbols = null;

            this.dropDownConnection.Populate();
            this.labelDescription.Populate();
            this.buttonAdd.Populate();
            this.buttonCancel.Populate();

            var connections = Core.Instance.Connections.Connected;

            // Only a List<Symbol> is accepted; any other parameter type leaves symbols null.
            if (args?.GetParam("SYMBOL") is List<Symbol> symbols)
            {
                this.symbols = symbols;
            }

            // With no connected connections, the symbols are still stored, but Add stays disabled,
            // so no mapping can start.
            if (connections.Length == 0)
            {
                this.dropDownConnection.Items.Clear();
                this.dropDownConnection.SelectedItem = null;
                this.buttonAdd.Enabled = false;
                return;
            }

            var items = new List<ComboItem>();
            foreach (var connection in connections)
            {
                items.Add(new ComboItem(connection.Name, connection.Id));
            }

            this.dropDownConnection.Items = items;
            // The first connection is preselected. With a single connection, Count is 1, so the
            // drop-down is disabled and that connection is the only choice.
            this.dropDownConnection.SelectedItem = items.First();
            this.dropDownConnection.Enabled = items.Count > 1;
            this.buttonAdd.Enabled = true;
        }

        public override void Localize()
        {
            base.Localize();

            this.dropDownConnection.Label = loc._("Corresponding connection");
            this.labelDescription.Text = loc._("We will try to automaticaly detect the best matching symbols from this vendor");
            this.buttonAdd.Text = loc._("Add");
            this.buttonCancel.Text = loc._("Cancel");
        }
        #endregion Populate

        #region When window closes

        protected override void OnWindowClose()
        {
            // The worker checks the token at the start of each symbol and after the name search,
            // so cancellation takes effect within one symbol's searches.
            if (this.cts != null)
            {
                this.cts.Cancel();
                this.cts.Dispose();
            }

            base.OnWindowClose();
        }
        #endregion

        private void ButtonAdd_Click(object sender, EventArgs e)
        {
            // Both guards are needed: a missing symbol list or an empty connection choice would
            // leave the worker with nothing to search.
            if (this.symbols == null)
                return;
            if (this.dropDownConnection.SelectedItem == null)
                return;

            // Both controls are disabled to block a second concurrent run; they are not
            // re-enabled, because the window closes on completion.
            this.dropDownConnection.Enabled = false;
            this.buttonAdd.Enabled = false;

            var connectionId = this.dropDownConnection.SelectedItem.Value.ToString();

            this.cts = new CancellationTokenSource();

            var token = this.cts.Token;

            // Passing the token to StartNew keeps the task from starting if cancellation has
            // already been requested.
            Task.Factory.StartNew(() =>
            {
                ProcessAutoMapping(this.symbols, connectionId, token, progressCallback: (progress, isComplete) =>
                {
                    // The callback runs on the worker thread, so UI changes are marshalled through
                    // Invoke; the null-conditional skips them once the window is gone.
                    this.Window?.Invoke(() =>
                    {
                        this.buttonAdd.Text = progress;
                    });

                    if (isComplete)
                    {
                        // Close is marshalled to the window like the progress updates.
                        this.Window?.Invoke(() => this.Window?.Close());
                    }
                });
            }, token);
        }

        private void ButtonCancel_Click(object sender, EventArgs e)
        {
            this.Window.Close();
        }

        /// <summary>
        /// Works in two phases: it first picks a target symbol for each source, then creates one
        /// map per source. Every source reached before cancellation gets a map entry, even with no
        /// match or after an exception, because the entry is added in finally. An early return on
        /// cancellation skips map creation and the "Complete" report.
        /// </summary>
        private static void ProcessAutoMapping(
            List<Symbol> symbols,
            string connectionId,
            CancellationToken token,
            Action<string, bool> progressCallback)
        {
            var map = new Dictionary<Symbol, Symbol>();

            for (int i = 0; i < symbols.Count; i++)
            {
                if (token.IsCancellationRequested)
                {
                    return;
                }

                var sourceSymbol = symbols[i];

                Symbol targetSymbol = null;

                try
                {
                    // 1st approach - without squeeze
                    {
                        // The asset-based search needs both a product and a quoting currency;
                        // without them, only the name search below is tried.
                        if (sourceSymbol.Product != null && sourceSymbol.QuotingCurrency != null)
                        {
                            string baseAsset = sourceSymbol.Product.Name;
                            string quoteAsset = sourceSymbol.QuotingCurrency.Name;

                            // Search symbols that contain baseAsset in name
                            var baseAssetSymbol = Core.Instance.SearchSymbols(new SearchSymbolsRequestParameters()
                            {
                                ConnectionId = connectionId,
                                CancellationToken = token,
                                FilterName = baseAsset,
                            });

                            // Search symbols that contain quoteAsset in name
                            var quoteAssetSymbol = Core.Instance.SearchSymbols(new SearchSymbolsRequestParameters()
                            {
                                ConnectionId = connectionId,
                                CancellationToken = token,
                                FilterName = quoteAsset,
                            });

                            // Combines both result lists, with duplicates removed by Union.
                            var intersection = baseAssetSymbol.Union(quoteAssetSymbol).ToList();

                            // Perform exact filtering criteria - asset names match the exact symbol assets
                            targetSymbol = intersection
                                .FirstOrDefault(p => p.Product?.Name == baseAsset && p.QuotingCurrency?.Name == quoteAsset);

                            if (targetSymbol == null)
                            {
                                // Perform inexact filtering criteria - asset names are contained in the name of the candidate symbol
                                targetSymbol = intersection
                                    .FirstOrDefault(p => p.Name.Contains(baseAsset) && p.Name.Contains(quoteAsset));
                            }
                        }

                        // The continue still runs the finally block, so the found symbol is
                        // recorded and progress is reported.
                        if (targetSymbol != null)
                        {
                            continue;
                        }
                    }

                    // 2nd approach - with squeeze
                    {
                        var foundTargetSymbols = Core.Instance.SearchSymbols(new SearchSymbolsRequestParameters()
                        {
                            ConnectionId = connectionId,
                            CancellationToken = token,
                            FilterName = sourceSymbol.Name,
                        });

                        // A return here still runs finally, so this source is recorded with a null
                        // target before the method exits.
                        if (token.IsCancellationRequested)
                        {
                            return;
                        }

                        var first = foundTargetSymbols.FirstOrDefault();
                        if (first != null)
                        {
                            // The first search hit is fetched again by its Id from its own
                            // connection, and the fetched symbol becomes the target.
                            targetSymbol = Core.Instance.GetSymbol(new GetSymbolRequestParameters()
                            {
                                SymbolId = first.Id,
                                CancellationToken = token,
                            }, first.ConnectionId);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // The failure is logged, and the symbol is still recorded with whatever target
                    // was found before the exception, possibly null.
                    Core.Instance.Loggers.Log(ex, "Symbols auto-matching");
                }
                finally
                {
                    map.Add(sourceSymbol, targetSymbol);

                    // Progress is 1-based: for example, the third of ten symbols reports "3 / 10".
                    progressCallback?.Invoke($"{i + 1} / {symbols.Count}", false);
                }
            }

            progressCallback?.Invoke("Maps creation...", false);

            foreach (var kvp in map)
            {
                try
                {
                    // Each map is active and routes quotes, tick, minute and day history, and
                    // volume analysis to the same target, which is null when no match was found.
                    Core.Instance.SymbolsMapping.AddSymbolMap(
                        new SymbolMappingParameters(kvp.Key)
                        {
                            IsActive = true,
                            QuotesSymbol = kvp.Value,
                            TickHistorySymbol = kvp.Value,
                            MinuteHistorySymbol = kvp.Value,
                            DayHistorySymbol = kvp.Value,
                            VolumeAnalysisSymbol = kvp.Value,
                        });
                }
                catch (Exception ex)
                {
                    // A failure on one map is logged, and the remaining maps are still added.
                    Core.Instance.Loggers.Log(ex, "Symbol map adding");
                }
            }

            // isComplete is true only here, which makes the caller close the window.
            progressCallback?.Invoke("Complete", true);
        }
    }
}

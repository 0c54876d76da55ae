/*
 * A toolbar button that, when clicked, opens the symbol lookup plugin in multiple-selection mode
 * just below the button. The plugin returns the chosen symbols through a callback. Each symbol is
 * then resolved through Core on a task and raised one at a time through OnSymbolSelected with its
 * index. A new selection cancels the work still running for the previous one, and Dispose cancels
 * whatever is outstanding.
 */
namespace MarketHeatMapPanel.Renderers.CellRenderer
{
    using System;
    using System.Collections.Generic;
    using System.Threading;
    using System.Threading.Tasks;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Native;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
    using TradingPlatform.PresentationLayer.Renderers.Toolbar;
    using MarketHeatMapPanel.Renderers.Common;

    class ToolBarRendererSymbolLookupButtonItem : ToolBarRendererButtonItem
    {
        private CancellationTokenSource cancellationSource;

        /// <summary>
        /// The event is raised from inside the task started by Task.Factory.StartNew, so handlers
        /// may run on a different thread from the one that clicked.
        /// </summary>
        public event Action<SymbolLookupEventArgs> OnSymbolSelected;

        public ToolBarRendererSymbolLookupButtonItem()
        {
            cancellationSource = new CancellationTokenSource();
        }

        public override bool ProcessMouseClick(NativeMouseEventArgs e)
        {
            // The lookup opens only when the base handler reports a real click.
            var isClicked = base.ProcessMouseClick(e);
            if (isClicked)
            {
                ShowSymbolLookup();
            }
            return isClicked;
        }

        public override void Dispose()
        {
            cancellationSource?.Cancel();
            base.Dispose();
        }

        public void ShowSymbolLookup()
        {
            // The window is positioned relative to the pointer, at the screen point of the
            // button's bottom-left corner, and starts with an empty search.
            var command = new ApplicationCommandOpenPlugin()
            {
                Name = "SymbolsLookupPlugin",
                Parameters = new PluginParameters()
                    .Add("CALLBACK", new Action<IList<Symbol>>(GetSymbolsCallbackAsync))
                    .Add("WINDOW_POSITION_TYPE", NativeWindowDefaultPositionType.RelativeToPointer)
                    .Add("POSITION", parentToolbar.PointToScreen(this.ClientRectangle.Left, this.ClientRectangle.Bottom))
                    .Add("SearchRequest", string.Empty)
                    .Add("SelectionMode", SelectionMode.Multiple)
            };
            Application.Instance.SendCommand(command);
        }

        private void GetSymbolsCallbackAsync(IList<Symbol> symbols)
        {
            // Cancelling first means only the latest selection keeps raising events.
            cancellationSource?.Cancel();
            cancellationSource = new CancellationTokenSource();
            var token = cancellationSource.Token;
            Task.Factory.StartNew(() =>
            {
                if (symbols == null)
                    return;

                if (symbols != null)
                {
                    for (int i = 0; i < symbols.Count; i++)
                    {
                        // The token is checked before and after each lookup, so a cancelled run
                        // raises no further events, even in the middle of the list.
                        if (token.IsCancellationRequested)
                            return;

                        var symbol = Core.Instance.GetSymbol(symbols[i].CreateInfo());
                        if (token.IsCancellationRequested)
                            return;

                        // Each event carries the whole requested list and the symbol's index in
                        // it, so a handler can tell which entry it belongs to.
                        var args = new SymbolLookupEventArgs { RequestedSymbols = symbols, LiveSymbol = symbol, SymbolIndex = i };
                        OnSymbolSelected?.Invoke(args);
                    }
                }

            }, cancellationSource.Token);
        }
    }
}

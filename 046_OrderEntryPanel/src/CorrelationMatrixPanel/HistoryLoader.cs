/*
 * Fetches price history for a queue of symbols on a background task and passes each result to
 * LoadCallBack listeners. Symbols wait in NonLoadedSymbols until a pass finds them in the Fine
 * state, then move to LoadedSymbols; any other state, or an exception, keeps them queued for the
 * next Load. Load and ReLoad both call Stop first, which cancels the running pass and swaps in a
 * fresh token source. The history window reaches back Range from the current UTC time, at the
 * TimeFrame taken from correlationParams.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;

namespace CorrelationMatrixPanel
{
    internal sealed class HistoryLoader
    {
        private readonly CorrelationParams correlationParams;
        /// <summary>
        /// Replaced after every Cancel in Stop, so each Load reads a token that is not already
        /// cancelled.
        /// </summary>
        private CancellationTokenSource cancelationTokenSource;

        public List<Symbol> NonLoadedSymbols { get; private set; }
        public List<Symbol> LoadedSymbols { get; private set; }
        public LoaderStatus Status { get; private set; }
        public event LoaderAction StartLoad;
        public event LoaderResponce LoadCallBack;

        public HistoryLoader(CorrelationParams correlationParams)
        {
            this.NonLoadedSymbols = new List<Symbol>();
            this.LoadedSymbols = new List<Symbol>();

            this.cancelationTokenSource = new CancellationTokenSource();
            this.correlationParams = correlationParams;
        }

        internal void AddSymbols(IList<Symbol> symbols)
        {
            foreach (var item in symbols)
            {
                // Matching uses CompareTo rather than reference equality, and only LoadedSymbols
                // is searched.
                if (!this.LoadedSymbols.Exists(i => i.CompareTo(item) == 0))
                    this.NonLoadedSymbols.Add(item);
            }
        }

        public async Task Load()
        {
            this.Stop();

            this.Status = LoaderStatus.Loading;
            // Captured before the task starts, so a later Stop that replaces the source still
            // cancels this pass through the old token.
            var token = this.cancelationTokenSource.Token;

            await Task.Factory.StartNew(() =>
            {
                List<Symbol> loadingSymbols = new List<Symbol>();

                foreach (var symbol in this.NonLoadedSymbols)
                {
                    if (token.IsCancellationRequested)
                        break;

                    try
                    {
                        var localSymbol = Core.Instance.GetSymbol(symbol.CreateInfo());
                        // Reports the symbol name, its position from IndexOf plus one, and the
                        // queue size; for example, the third of five symbols reports 3 and 5.
                        this.StartLoad?.Invoke(localSymbol.Name, this.NonLoadedSymbols.IndexOf(localSymbol) + 1, this.NonLoadedSymbols.Count);

                        if (token.IsCancellationRequested)
                            break;

                        this.Subscribe(symbol);

                        // Start time is now minus Range; for example, a 30-day Range asks for the
                        // last 30 days of bars at TimeFrame.
                        var history = localSymbol.GetHistory(this.correlationParams.TimeFrame, localSymbol.HistoryType, Core.Instance.TimeUtils.DateTimeUtcNow.AddTicks(-this.correlationParams.Range.Ticks));

                        if (token.IsCancellationRequested)
                            break;

                        this.LoadCallBack?.Invoke(history);

                        // Symbols that are not yet Fine are kept in loadingSymbols, which becomes
                        // the queue for the next Load.
                        if (localSymbol.State == BusinessObjectState.Fine)
                            this.LoadedSymbols.Add(localSymbol);
                        else
                            loadingSymbols.Add(symbol);
                    }
                    catch (Exception ex)
                    {
                        loadingSymbols.Add(symbol);
                        Core.Instance.Loggers.Log(ex);
                    }
                }

                // A cancelled pass leaves NonLoadedSymbols as it was.
                if (!token.IsCancellationRequested)
                {
                    this.NonLoadedSymbols = loadingSymbols;
                    this.Status = LoaderStatus.Ready;
                }

            }, token);
        }

        /// <summary>
        /// Every loaded symbol is queued again with the pending ones, so the whole set reloads from
        /// scratch.
        /// </summary>
        public async Task ReLoad()
        {
            this.Stop();

            // Loaded symbols come first, followed by pending ones that match no loaded symbol by
            // CompareTo.
            this.NonLoadedSymbols = this.LoadedSymbols.Concat(this.NonLoadedSymbols.Where(s => !this.LoadedSymbols.Exists(i => i.CompareTo(s) == 0))).ToList();

            // Emptied before Load so that the pass re-adds each symbol that comes back Fine.
            this.LoadedSymbols.Clear();
            await Load();
        }

        public void Stop()
        {
            // Cancel only signals the token, and a running pass stops at its next check, so Status
            // reads Ready before the background loop has exited.
            this.cancelationTokenSource.Cancel();
            this.cancelationTokenSource = new CancellationTokenSource();

            this.Status = LoaderStatus.Ready;
        }

        internal void Clear()
        {
            this.NonLoadedSymbols.Clear();

            // Only loaded symbols are unsubscribed here.
            foreach (var symbol in this.LoadedSymbols)
            {
                this.Unsubscribe(symbol);
            }

            this.LoadedSymbols.Clear();
        }

        internal void RemoveSymbolByName(string primary)
        {
            // Find returns null when no loaded symbol has that name, and RemoveSymbol then returns
            // without doing anything.
            var symbol = this.LoadedSymbols.Find(i => i.Name == primary);
            this.RemoveSymbol(symbol);
        }

        internal void RemoveSymbol(Symbol symbol)
        {
            if (symbol == null)
                return;

            this.Unsubscribe(symbol);
            this.LoadedSymbols.Remove(symbol);
        }

        internal void ChangeOrderOfLoadedSymbols(IList<string> symbolsIdOrder)
        {
            // Ids with no loaded symbol are skipped. Loaded symbols whose id is absent from the
            // list are dropped from LoadedSymbols without being unsubscribed.
            var newOrder = new List<Symbol>();

            foreach (var id in symbolsIdOrder)
            {
                var symbol = this.LoadedSymbols.Find(s => s.Id == id);

                if (symbol != null)
                    newOrder.Add(symbol);
            }

            this.LoadedSymbols = newOrder;
        }

        private void Unsubscribe(Symbol symbol)
        {
            if (symbol == null)
                return;

            // Uses the same method groups as Subscribe, so these removals detach the handlers
            // added there.
            symbol.NewQuote -= this.Symbol_NewQuote;
            symbol.NewLast -= this.Symbol_NewLast;
        }

        private void Subscribe(Symbol symbol)
        {
            if (symbol == null)
                return;

            // Called from Load for each symbol, before its history is requested.
            symbol.NewQuote += this.Symbol_NewQuote;
            symbol.NewLast += this.Symbol_NewLast;
        }

        private void Symbol_NewLast(Symbol symbol, Last last)
        {
        }

        private void Symbol_NewQuote(Symbol symbol, Quote quote)
        {
        }
    }
}

/*
 * Bundles one history request, made of a board Id and the symbol and range to load, with a
 * cancellation source of its own, so cancelling one load leaves other tickets running.
 */
namespace QuoteBoardPanel.Misc
{
    using global::QuoteBoardPanel.Models;
    using Range = global::QuoteBoardPanel.Models.Range;
    using System;
    using System.Threading;
    using TradingPlatform.BusinessLayer;

    internal class LoaderTicket
    {
        public CancellationTokenSource CancellationToken { get; private set; }

        public Symbol Symbol { get; private set; }

        public Guid Id { get; private set; }

        public Range Range { get; private set; }

        public LoaderTicket(Guid id, Symbol symbol, Range range)
        {
            Id = id;
            Symbol = symbol;
            Range = range;

            CancellationToken = new CancellationTokenSource();
        }
    }
}

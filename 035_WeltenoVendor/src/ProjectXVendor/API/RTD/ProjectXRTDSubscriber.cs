/*
 * Keeps per-contract real-time state: the contract, the latest quote, order book and level 2
 * flags, and best bid and ask prices. TryUpdateQuoteItem merges partial bid and ask changes into
 * the stored quote, creates the quote if it is null, and hands back the result.
 */
using System;
using System.Reflection;
using ProjectXVendor.API.REST.Models;
using ProjectXVendor.API.RTD.Models;

namespace ProjectXVendor.API.RTD
{
    [Obfuscation(Exclude = true)]
    class ProjectXRTDSubscriber
    {
        public readonly ProjectXContract Contract;

        public ProjectXQuoteItem QuoteItem
        {
            get;
            set;
        }

        public bool IsOrderBookCreated
        {
            get;
            set;
        }

        public bool IsLevel2Supported
        {
            get;
            set;
        }

        public double BestAsk
        {
            get;
            set;
        }

        public double BestBid
        {
            get;
            set;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectXRTDSubscriber"/> class.
        /// </summary>
        /// <param name="contract">The contract associated with this subscriber.</param>
        public ProjectXRTDSubscriber(ProjectXContract contract)
        {
            this.Contract = contract;
            // A quote is created here, so the creation branch in TryUpdateQuoteItem runs only if
            // QuoteItem is later set to null from outside.
            this.QuoteItem = new ProjectXQuoteItem();
        }

        public bool TryUpdateQuoteItem(double? ask, double? bid, DateTime time, out ProjectXQuoteItem quote)
        {
            quote = null;

            // When no quote exists yet, a missing ask or bid becomes 0 and both sizes start at 0.
            if(this.QuoteItem == null)
            {
                var item = new ProjectXQuoteItem { Ask = ask.GetValueOrDefault(), AskSize = 0, Bid = bid.GetValueOrDefault(), BidSize = 0, Time = time };
                quote = item;
                this.QuoteItem = item;
            }
            else
            {
                // Only sides that have a value are overwritten. For example, ask 101.5 with bid
                // null keeps the previous bid. The time is replaced on every call.
                if(ask.HasValue)
                {
                    this.QuoteItem.Ask = ask.Value;
                }
                if(bid.HasValue)
                {
                    this.QuoteItem.Bid = bid.Value;
                }
                this.QuoteItem.Time = time;
                quote = this.QuoteItem;
            }

            // Both branches assign quote, so the method returns true each time. The caller
            // receives the stored quote object itself, not a copy.
            return quote != null;
        }
    }
}

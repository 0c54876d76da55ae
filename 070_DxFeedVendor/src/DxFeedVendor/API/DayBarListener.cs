/*
 * Receives dxFeed event buffers for quotes, trades, extended-hours trades, summaries and profiles,
 * and passes each event in a buffer, one at a time and in buffer order, to the matching public
 * delegate. Quote buffers are walked on a separate task, while the other four kinds are walked on
 * the calling thread before the callback returns. A delegate left null means events of that kind
 * are read and then dropped.
 */
using com.dxfeed.api;
using com.dxfeed.api.events;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace DxFeedVendor.API
{
    class DayBarListener : IDxQuoteListener, IDxTradeListener, IDxSummaryListener, IDxTradeETHListener, IDxProfileListener
    {
        /// <summary>
        /// Assigned by the owner of the listener; each one receives single events, not buffers, and
        /// may be replaced at any time because it is read anew for every event.
        /// </summary>
        public Action<IDxTradeBase> OnTradeHandler;
        public Action<IDxTradeBase> OnTradeETHHandler;
        public Action<IDxSummary> OnFundamentalHandler;
        public Action<IDxQuote> OnQuoteHandler;
        public Action<IDxProfile> OnProfileHandler;

        /// <summary>
        /// Summary events are delivered through OnFundamentalHandler; there is no separate summary
        /// delegate.
        /// </summary>
        public void OnSummary<TB, TE>(TB buf)
            where TB : IDxEventBuf<TE>
            where TE : IDxSummary
        {
            using (IEnumerator<TE> it = buf.GetEnumerator())
                while (it.MoveNext())
                {
                    TE elm = it.Current;
                    OnFundamentalHandler?.Invoke(elm);
                }
        }

        public void OnQuote<TB, TE>(TB buf)
            where TB : IDxEventBuf<TE>
            where TE : IDxQuote
        {
            // The quote batch is enumerated on a task-pool thread, so OnQuote returns at once.
            // Quote handlers can therefore run at the same time as the trade, summary and profile
            // handlers, and at the same time as later quote batches.
            Task.Factory.StartNew(() =>
            {
                using (IEnumerator<TE> it = buf.GetEnumerator())
                    while (it.MoveNext())
                    {
                        TE elm = it.Current;
                        OnQuoteHandler?.Invoke(elm);
                    }
            });
        }

        public void OnTrade<TB, TE>(TB buf)
            where TB : IDxEventBuf<TE>
            where TE : IDxTrade
        {
            using (IEnumerator<TE> it = buf.GetEnumerator())
                while (it.MoveNext())
                {
                    TE elm = it.Current;
                    OnTradeHandler?.Invoke(elm);
                }
        }

        public void OnTradeETH<TB, TE>(TB buf)
            where TB : IDxEventBuf<TE>
            where TE : IDxTradeETH
        {
            using (IEnumerator<TE> it = buf.GetEnumerator())
                while (it.MoveNext())
                {
                    TE elm = it.Current;
                    OnTradeETHHandler?.Invoke(elm);
                }
        }

        public void OnProfile<TB, TE>(TB buf)
            where TB : IDxEventBuf<TE>
            where TE : IDxProfile
        {
            using (IEnumerator<TE> it = buf.GetEnumerator())
                while (it.MoveNext())
                {
                    TE elm = it.Current;
                    OnProfileHandler?.Invoke(elm);
                }
        }
    }
}

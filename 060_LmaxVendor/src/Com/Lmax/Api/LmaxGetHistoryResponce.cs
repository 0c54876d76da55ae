/*
 * Holds the state of one history request: its interval and period, the items collected, a finish
 * flag and a cancellation token. The token and the interval can be set only inside the assembly.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace Com.Lmax.Api
{
    public class LmaxGetHistoryResponce
    {
        public bool LoadingFinish;

        //внутренний 
        internal CancellationToken _cancellationToken;

        private Interval<DateTime> interval;

        public Period periodRequest;

        public List<IHistoryItem> History;

        public Interval<DateTime> Interval { get => interval; internal set => interval = value; }
    }
}

/*
 * A buffered trade processor that hands each trade to a delegate set from outside and logs any
 * exception thrown while the delegate runs.
 */
using System;
using TradingPlatform.BusinessLayer;
using Utils = TradingPlatform.BusinessLayer.Utils;

namespace AccountPerformancePanel
{
    internal class TradeBufferedProcessor : Utils.BufferedProcessor<Trade>
    {
        public Action<Trade> Processor { get; set; }
        /// <summary>
        /// Processor must be set before trades arrive. An exception thrown in the handler is logged
        /// here and does not leave Process.
        /// </summary>
        protected override void Process(Trade subject)
        {
            try
            {
                Processor(subject);
            }
            catch(Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }
        /// <summary>
        /// Exposes the base class's Clear under the name Reset.
        /// </summary>
        public void Reset()
        {
            Clear();
        }
    }
}

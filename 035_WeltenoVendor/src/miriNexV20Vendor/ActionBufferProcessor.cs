/*
 * Turns the platform's buffered processor for miriNexPosition into an event, so each processed
 * position is handed to OnProcess subscribers.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace miriNexV20Vendor
{
    class ActionBufferProcessor : BufferedProcessor<miriNexPosition>
    {
        public event Action<miriNexPosition> OnProcess;
        protected override void Process(miriNexPosition subject) => OnProcess?.Invoke(subject);
    }
}

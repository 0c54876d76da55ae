/*
 * Counts Push calls while started, raises OnTimeElapsed on every ticksPeriod-th one and then
 * restarts the count. With ticksPeriod 3, the third push raises it.
 */
using System;

namespace QuoteBoardPanel.Models
{
    /// <summary>
    /// This class is used for internal ticks counting (for purposes of optimization). 
    /// <para/>It sends an event when the specified counter is reached.
    /// </summary>
    internal sealed class TimeTicker
    {
        private readonly int ticksPeriod;
        private int counter;

        private bool isStarted;

        internal event Action OnTimeElapsed;

        public TimeTicker(int ticksPeriod)
        {
            if (ticksPeriod <= 0)
            {
                throw new ArgumentOutOfRangeException("ticksPeriod can't be less than 0.");
            }

            this.ticksPeriod = ticksPeriod;

            NullifyCounter();
        }

        /// <summary>
        /// Ignored while stopped or paused, so those calls are not counted.
        /// </summary>
        internal void Push()
        {
            if (!isStarted)
                return;

            counter += 1;

            if (counter < ticksPeriod)
                return;

            OnTimeElapsed?.Invoke();

            NullifyCounter();
        }

        internal void Start()
        {
            isStarted = true;
        }

        internal void Stop()
        {
            Break();
            NullifyCounter();
        }

        /// <summary>
        /// Pauses without clearing the count, so after Start the next event may come sooner; Stop
        /// also resets the count to 0.
        /// </summary>
        internal void Break()
        {
            isStarted = false;
        }

        private void NullifyCounter()
        {
            counter = 0;
        }
    }
}

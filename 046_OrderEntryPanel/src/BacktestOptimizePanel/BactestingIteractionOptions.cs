/*
 * Holds the options for a live backtest: whether the run is interactive and the history player
 * speed request; the copy constructor copies the flag and builds a new speed request from the
 * source one.
 */
using EmulatorBasedHelper.CustomRequests;

namespace BacktestOptimizePanel
{
    internal sealed class BactestingIteractionOptions
    {
        public BactestingIteractionOptions() { }
        public BactestingIteractionOptions(BactestingIteractionOptions bactestingIteractionOptions)
        {
            IsInteractive = bactestingIteractionOptions.IsInteractive;
            Speed = new SetHistoryPlayerSpeedRequest(bactestingIteractionOptions.Speed);
        }

        public bool IsInteractive { get; set; } = false;
        public SetHistoryPlayerSpeedRequest Speed { get; set; }
    }
}

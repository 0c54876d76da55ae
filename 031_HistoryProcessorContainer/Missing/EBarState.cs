// The Reversal processor's bar state (which side of the range the last price broke), written from its callers.
namespace HistoryProcessorReversal;

internal enum EBarState
{
    NoBrokenBarState,
    UpRangeBroken,
    DownRangeBroken,
}

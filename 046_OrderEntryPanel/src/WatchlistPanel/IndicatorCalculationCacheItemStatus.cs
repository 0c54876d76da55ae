/*
 * Lists eight status values that an indicator calculation cache item can hold.
 */
namespace WatchlistPanel
{
    internal enum IndicatorCalculationCacheItemStatus
    {
        WaitingForProcessing,

        StartLoading,

        Processed,

        WaitingForBars,

        PrepareToCalculate,

        Canceled,

        NotAllowedByLicense,

        Complited,
    }
}

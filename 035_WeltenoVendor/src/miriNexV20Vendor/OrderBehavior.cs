/*
 * Internal order kind: Default, StopLoss or TakeProfit, with Default as zero.
 */
namespace miriNexV20Vendor
{
    internal enum OrderBehavior
    {
        Default = 0,
        StopLoss = 1,
        TakeProfit = 2
    }
}

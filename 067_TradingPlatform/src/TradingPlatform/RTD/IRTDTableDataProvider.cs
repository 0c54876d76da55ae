/*
 * Lets a table source raise update ticks and serve cell snapshots.
 */
using System;

namespace TradingPlatform.RTD
{
    public interface IRTDTableDataProvider
    {
        event Action RTDUpdateTimerTick;

        RTDTableSnapshot GetTableSnapshot(int[] rows, int[] columns);
    }
}

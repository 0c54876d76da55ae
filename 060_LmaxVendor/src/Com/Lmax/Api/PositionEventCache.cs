/*
 * Keeps only the latest position event per instrument ID. GetCurrentQnt returns that event's open
 * quantity, or zero for an instrument never seen.
 */
using System.Collections.Concurrent;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer.Utils;

namespace Com.Lmax.Api
{
    public class PositionEventCache
    {
        public Dictionary<long,Position.PositionEvent> positions;

        public PositionEventCache()
        {
            positions = new Dictionary<long,Position.PositionEvent>();
        }
        //контекст не  потокобезопасен 
        public void ProcessPositions(Position.PositionEvent pos)
        {
            // A later event for the same instrument replaces the earlier one.
            positions[pos.InstrumentId] = pos;
        }

        public decimal GetCurrentQnt(long insID)
        {
            if (positions.TryGetValue(insID, out Position.PositionEvent pos))
                return pos.OpenQuantity;
            else
                return decimal.Zero;
        }

    }
}

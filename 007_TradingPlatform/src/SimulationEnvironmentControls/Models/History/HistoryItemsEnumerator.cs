/*
 * Walks a list of history items forward, starting before the first item, and can read the next
 * item's start time without moving.
 */
using System.Collections;
using System.Collections.Generic;

namespace SimulationEnvironmentControls.Models.History
{
    internal sealed class HistoryItemsEnumerator : IEnumerator<TradingPlatform.BusinessLayer.IHistoryItem>
    {
        private readonly IList<TradingPlatform.BusinessLayer.IHistoryItem> items;

        private int position;

        public TradingPlatform.BusinessLayer.IHistoryItem Current
        {
            get
            {
                // Before the first MoveNext, or after moving past the end, Current returns null
                // instead of throwing.
                if (position == -1)
                {
                    return null;
                }

                if (position >= items?.Count)
                {
                    return null;
                }

                return items?[position];
            }
        }

        public long NextPositionTime
        {
            get
            {
                // Returns -1 once the current item is the last one. Before the first MoveNext, it
                // returns the first item's time.
                if (position >= items.Count - 1)
                {
                    return -1;
                }

                return items[position + 1].TicksLeft;
            }
        }

        object IEnumerator.Current => Current;

        public HistoryItemsEnumerator(IList<TradingPlatform.BusinessLayer.IHistoryItem> values)
        {
            Reset();
            items = values;
        }

        public bool MoveNext()
        {
            // Position keeps growing after the end, so Current stays null until Reset is called.
            return ++position < items.Count;
        }

        public void Reset()
        {
            position = -1;
        }

        public void Dispose()
        {
        }
    }
}

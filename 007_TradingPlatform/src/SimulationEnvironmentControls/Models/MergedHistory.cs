/*
 * Merges several period iterators into one time-ordered stream. Each MoveNext advances every
 * iterator whose next position time equals the smallest positive one. Current returns each
 * iterator's current item in the order the iterators were added.
 */
using System.Collections.Generic;
using System.Linq;
using PeriodIterator = SimulationEnvironmentControls.Models.History.HistoryItemsEnumerator;

using TradingPlatform.BusinessLayer;

namespace SimulationEnvironmentControls.Models;

internal sealed class MergedHistory : IEnumerator<IHistoryItem[]>
{
    private readonly List<PeriodIterator> _list;

    public MergedHistory()
    {
        _list = new List<PeriodIterator>();
    }

    public void Add(PeriodIterator periodIterator)
    {
        _list.Add(periodIterator);
    }

    public IHistoryItem[] Current => _list.Select(x => x.Current).ToArray();

    object System.Collections.IEnumerator.Current => Current;

    public void Dispose()
    {
        foreach (PeriodIterator itm in _list)
        {
            itm.Dispose();
        }

        _list.Clear();
    }

    public void Reset()
    {
        foreach (PeriodIterator itm in _list)
        {
            itm.Reset();
        }
    }

    public bool MoveNext()
    {
        // Non-positive times count as exhausted. For next times 5, 0, 5 and 7, only the first and
        // third iterators advance, and the others keep their previous Current.
        long[] ts = _list.Select(x => x.NextPositionTime).Where(x => x > 0).ToArray();
        if (!ts.Any()) return false;

        long time = ts.Min();

        foreach (PeriodIterator itm in _list)
        {
            if (itm.NextPositionTime == time)
            {
                itm.MoveNext();
            }
        }

        return true;
    }
}

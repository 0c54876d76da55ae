/*
 * Keeps the position records of one position set type per symbol and rebuilds them from
 * incremental change messages. ApplyChanges drops changes for any other set type. It then creates
 * an entry the first time a symbol appears, or empties an existing entry when the change asks for
 * a reset. Next it builds a new record array by copying ranges of the old array and inserting each
 * edit's record. Finally it raises PositionRemoved when the result is empty and PositionUpdated
 * otherwise, passing the same entry object that PositionsCache stores.
 */
using System;
using System.Collections.Generic;
using BellaVio.API;

namespace BellaVio.Integration
{
internal class ValratecPositionsCache : IDisposable {
    private readonly ValratecPositionSetType positionSetType;
    private readonly IDictionary<string, ValratecPositionsCacheEntry> positionsCache;

    public ValratecPositionSetType PositionSetType => positionSetType;

    internal IDictionary<string, ValratecPositionsCacheEntry> PositionsCache => positionsCache;

    internal event Action<ValratecPositionsCacheEntry> PositionUpdated;

    internal event Action<ValratecPositionsCacheEntry> PositionRemoved;

    public ValratecPositionsCache(ValratecPositionSetType setType) {
        positionSetType = setType;
        positionsCache = new Dictionary<string, ValratecPositionsCacheEntry>();
    }

    internal void ApplyChanges(ValratecPositionsChange change)
    {
        if (change.PositionSetType != PositionSetType) {
            return;
        }

        // A new entry starts with an empty record array because its constructor calls Reset, so
        // NeedReset only matters for a symbol already cached.
        if(!PositionsCache.TryGetValue(change.Symbol, out ValratecPositionsCacheEntry entry))
        {
            PositionsCache[change.Symbol] = entry = new ValratecPositionsCacheEntry
            {
                Account = change.Account,
                Currency = change.Currency,
                Code = change.Code,
                Symbol = change.Symbol
            };
        }
        else if(change.NeedReset)
        {
            entry.Reset();
        }

        var positions = new List<ValratecPositionRecord>();
        var cached = entry.Cache;
        // Each edit copies old records from From up to but not including To, then appends its own
        // Position if it has one. Example: old [a, b, c] with edits {0, 1, x} and {2, 3, none}
        // gives [a, x, c], and b is dropped because no edit copies index 1. The break skips
        // indices past the old array's end.
        foreach (ValratecPositionEdit edit in change.Edits)
        {
            int index = edit.From.Value;
            while (index < edit.To.Value)
            {
                if (cached.Length <= index) 
                {
                    break;
                }

                positions.Add(cached[index]);
                index++;
            }

            if (edit.Position != null) {
                positions.Add(edit.Position);
            }
        }

        var result = positions.ToArray();

        PositionsCache[change.Symbol].Cache = result;
        // An empty result, including a change with no edits, reports removal, but the entry stays
        // in the dictionary holding an empty array.
        if (positions.Count == 0) {
            PositionRemoved?.Invoke(entry);
        } else {
            PositionUpdated?.Invoke(entry);
        }
    }

    public void Dispose() {
        PositionsCache.Clear();
    }
}
}

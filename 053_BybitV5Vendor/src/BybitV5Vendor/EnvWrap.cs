/*
 * Indexes Bybit symbols so they can be looked up by either of two ids. Each BybitSymbolCollection
 * keeps two dictionaries, one keyed by terminal id and one by Bybit id, and both point to the same
 * symbol objects. BybitSymbolStorage holds one collection per kind (spot, futures, index, options)
 * and enumerates them in that order. Its text search, futures-by-base-coin query and the
 * TryGetSymbol and TryGetOptionSymbol lookups scan that combined sequence. Disposing the storage
 * clears every collection.
 */
using BybitV5API.API;
using BybitV5API.API.Models;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BybitV5Vendor
{
  //------------------------
  internal class BybitSymbolCollection<T> :
    IEnumerable<T>,
    IDisposable
    where T : BybitSymbol
  {
    //---------------------------------------
    private readonly IDictionary<string, T> _byTerminalId;
    /// <summary>
    /// Add and Clear update both dictionaries together so that the two indexes stay in step.
    /// </summary>
    private readonly IDictionary<string, T> _byBybitId;

    //---------------------------------------
    public BybitSymbolCollection()
    {
      _byTerminalId = new Dictionary<string, T>();
      _byBybitId = new Dictionary<string, T>();
    }

    //---------------------------------------
    public virtual void Add(T symbol)
    {
      if (symbol == null)
      {
        throw new ArgumentNullException($"{nameof(symbol)}");
      }

      // Both ids are required because the symbol is stored under each of them.
      if (string.IsNullOrEmpty(symbol.TerminalSymbolId))
      {
        throw new ArgumentException("[the symbol does not have a terminal id] " + symbol.SymbolName);
      }

      if (string.IsNullOrEmpty(symbol.BybitSymbolId))
      {
        throw new ArgumentException("[the symbol does not have a bybit id] " + symbol.SymbolName);
      }

      // The indexer overwrites, so adding a symbol whose id is already present replaces the
      // earlier entry instead of throwing.
      _byTerminalId[symbol.TerminalSymbolId] = symbol;
      _byBybitId[symbol.BybitSymbolId] = symbol;
    }

    //---------------------------------------
    public virtual void Clear()
    {
      _byTerminalId.Clear();
      _byBybitId.Clear();
    }

    //---------------------------------------
    public bool ContainsTerminalId(string terminalId)
    {
      return _byTerminalId.ContainsKey(terminalId);
    }

    public bool ContainsBybitId(string bybitId)
    {
      return _byBybitId.ContainsKey(bybitId);
    }

    //---------------------------------------
    public bool TryGetByTerminalId(string terminalId, out T symbol)
    {
      return _byTerminalId.TryGetValue(terminalId, out symbol);
    }

    public bool TryGetByBybitId(string bybitId, out T symbol)
    {
      return _byBybitId.TryGetValue(bybitId, out symbol);
    }

    //---------------------------------------
    public bool TryGetByTerminalId<TSymbol>(string terminalId, out TSymbol symbol)
      where TSymbol : T
    {
      T found;
      bool res = this.TryGetByTerminalId(terminalId, out found);
      // The as cast gives null when the stored symbol is a different subtype, or when nothing was
      // found. The method then returns false even though an entry with that id may exist.
      symbol = found as TSymbol;

      return (symbol != null) && res;
    }

    public bool TryGetByBybitId<TSymbol>(string bybitId, out TSymbol symbol)
      where TSymbol : T
    {
      T found;
      bool res = TryGetByBybitId(bybitId, out found);
      symbol = found as TSymbol;

      return (symbol != null) && res;
    }

    //---------------------------------------
    public void Dispose()
    {
      // Disposal only empties the dictionaries; the symbol objects themselves are not disposed.
      this.Clear();
    }

    //---------------------------------------
    public IEnumerator<T> GetEnumerator()
    {
      // Enumeration walks the terminal-id index, and the dictionary does not guarantee any order.
      return _byTerminalId.Values.GetEnumerator();
    }

    System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
    {
      return this.GetEnumerator();
    }
  }

  //------------------------
  internal class BybitSymbolStorage :
    IDisposable,
    IEnumerable<BybitSymbol>
  {
    //---------------------------------------
    private readonly BybitSymbolCollection<BybitSpotSymbol> _spotSymbols;
    private readonly BybitSymbolCollection<BybitFutureSymbol> _futureSymbols;
    private readonly BybitSymbolCollection<BybitIndexSymbol> _indexSymbols;
    private readonly BybitSymbolCollection<BybitOptionSymbol> _optionSymbols;

    //---------------------------------------
    public BybitSymbolCollection<BybitSpotSymbol> SpotSymbols { get => _spotSymbols; }

    public BybitSymbolCollection<BybitFutureSymbol> FutureSymbols { get => _futureSymbols; }

    public BybitSymbolCollection<BybitIndexSymbol> IndexSymbols { get => _indexSymbols; }

    public BybitSymbolCollection<BybitOptionSymbol> OptionSymbols { get => _optionSymbols; }

    //---------------------------------------
    public BybitSymbolStorage()
    {
      _spotSymbols = new BybitSymbolCollection<BybitSpotSymbol>();
      _futureSymbols = new BybitSymbolCollection<BybitFutureSymbol>();
      _indexSymbols = new BybitSymbolCollection<BybitIndexSymbol>();
      _optionSymbols = new BybitSymbolCollection<BybitOptionSymbol>();
    }

    //---------------------------------------
    internal void Add(BybitFutureSymbol symbol)
    {
      FutureSymbols.Add(symbol);
    }

    internal void Add(BybitIndexSymbol symbol)
    {
      IndexSymbols.Add(symbol);
    }

    internal void Add(BybitSpotSymbol symbol)
    {
      SpotSymbols.Add(symbol);
    }

    internal void Add(BybitOptionSymbol symbol)
    {
      OptionSymbols.Add(symbol);
    }

    //---------------------------------------
    internal IEnumerable<BybitSymbol> FindSymbols(
      string filter, IList<TradingPlatform.BusinessLayer.SymbolType> types
    )
    {
      // A symbol matches when its mapped type is in the requested list and the filter occurs,
      // ignoring case, in its terminal id or its name. An empty filter therefore matches every
      // symbol of the listed types.
      foreach (var symbol in this)
      {
        if (
          types.Contains(BybitV5Extensions.ToSymbolType(symbol.Type)) &&
          (symbol.TerminalSymbolId.Contains(filter, StringComparison.InvariantCultureIgnoreCase) ||
          symbol.SymbolName.Contains(filter, StringComparison.InvariantCultureIgnoreCase))
        )
        {
          yield return symbol;
        }
      }
    }

    internal IEnumerable<BybitFutureSymbol> GetFutures(string baseCoin)
    {
      // Only entries whose Type is Futures are returned, so other types kept in this collection
      // are skipped. The base coin comparison is exact and case-sensitive.
      foreach (BybitFutureSymbol symbol in FutureSymbols)
      {
        if (
          symbol.Type == BybitSymbolType.Futures &&
          symbol.BaseCoin == baseCoin
        )
        {
          yield return symbol;
        }
      }
    }

    //---------------------------------------
    internal bool TryGetSymbol(string terminalId, out BybitSymbol symbol)
    {
      // This is a linear scan rather than a dictionary lookup, and the first match wins in the
      // order spot, futures, index, options.
      symbol = this.FirstOrDefault(o => o.TerminalSymbolId == terminalId);

      return symbol != null;
    }

    internal bool TryGetSymbol(BybitCategory category, string bybitId, out BybitSymbol symbol)
    {
      // The category is checked as well, so a Bybit id that appears in more than one collection
      // resolves to the entry in the given category.
      symbol = this.FirstOrDefault(o => o.BybitSymbolId == bybitId && o.Category == category);

      return symbol != null;
    }

    internal bool TryGetOptionSymbol(BybitOptionUnderlierIndexSymbol underlier, out BybitOptionSymbol symbol)
    {
      // Matching is by reference, not by equality: it finds the first option whose Underlier is
      // this exact object.
      symbol = OptionSymbols.FirstOrDefault(o => ReferenceEquals(o.Underlier, underlier));

      return symbol != null;
    }

    //---------------------------------------
    public void Dispose()
    {
      // Each collection's Dispose empties both of its dictionaries.
      SpotSymbols.Dispose();
      FutureSymbols.Dispose();
      IndexSymbols.Dispose();
      OptionSymbols.Dispose();
    }

    //---------------------------------------
    public IEnumerator<BybitSymbol> GetEnumerator()
    {
      // The iterator is lazy, so adding to or clearing a collection while the storage is being
      // enumerated makes the underlying dictionary enumerator throw.
      foreach (var symbol in SpotSymbols)
      {
        yield return symbol;
      }

      foreach (var symbol in FutureSymbols)
      {
        yield return symbol;
      }

      foreach (var symbol in IndexSymbols)
      {
        yield return symbol;
      }

      foreach (var symbol in OptionSymbols)
      {
        yield return symbol;
      }
    }

    System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
    {
      return this.GetEnumerator();
    }
  }
}

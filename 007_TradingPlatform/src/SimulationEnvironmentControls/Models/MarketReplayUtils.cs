/*
 * Writes replay history for a set of symbols into one binary file, merged in time order. Each
 * symbol adds reader contexts for last and mark quotes, depending on its generation mode, and
 * always one for DOM. The loop then refreshes any context whose cache needs it and picks the
 * unfinished context with the earliest next time. It appends that context's holder as a
 * length-prefixed protobuf record, and repeats until every context finishes or cancellation is
 * requested.
 */
namespace SimulationEnvironmentControls.Models;
using EmulatorBasedHelper;
using ProtoBuf;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;

public static class MarketReplayUtils
{
    public static void CacheHistorySingleFile(IEnumerable<SymboltemMarketReplay> symbolItems, string basePath, DateTime from, DateTime to, CancellationToken token, IProgress<string> progress)
    {
        try
        {
            // Progress strings are colon-separated: the method name, then a fraction from 0 to 1,
            // and in later reports the record count and a trailing 1. The interpolated 0 here is a
            // literal start value.
            progress?.Report($"{nameof(CacheHistorySingleFile)}:{0}");

            List<SymbolStreamReaderContext> list = [];

            foreach (var symbolItem in symbolItems)
            {

                // Only the two listed modes add a last-quote context, and any other mode leaves
                // this symbol without one. General settings reuse the DOM parameters, while custom
                // uses the symbol's own last parameters.
                switch (symbolItem.LastQuoteGenerationParameters.EnableGeneration)
                {
                    case QuoteGenerationParametersGenerationType.UsingGeneralSettings:
                        list.Add(new LastSymbolStreamReaderContext(symbolItem.UniqueId, symbolItem.Symbol, new QuoteGenerationParameters(symbolItem.DomQuoteGenerationParameters), from, to));
                        break;
                    case QuoteGenerationParametersGenerationType.Custom:
                        list.Add(new LastSymbolStreamReaderContext(symbolItem.UniqueId, symbolItem.Symbol, new QuoteGenerationParameters(symbolItem.LastQuoteGenerationParameters), from, to));
                        break;
                }
                switch (symbolItem.MarkQuoteGenerationParameters.EnableGeneration)
                {
                    case QuoteGenerationParametersGenerationType.UsingGeneralSettings:
                        list.Add(new MarkSymbolStreamReaderContext(symbolItem.UniqueId, symbolItem.Symbol, new QuoteGenerationParameters(symbolItem.DomQuoteGenerationParameters), from, to));
                        break;
                    case QuoteGenerationParametersGenerationType.Custom:
                        list.Add(new MarkSymbolStreamReaderContext(symbolItem.UniqueId, symbolItem.Symbol, new QuoteGenerationParameters(symbolItem.MarkQuoteGenerationParameters), from, to));
                        break;
                }
                // A DOM context is added for every symbol whatever the last and mark modes are.
                list.Add(new DomSymbolStreamReaderContext(symbolItem.UniqueId, symbolItem.Symbol, new QuoteGenerationParametersDom(symbolItem.DomQuoteGenerationParameters), from, to));
            }

            if (!Directory.Exists(basePath))
                Directory.CreateDirectory(basePath);

            // FileMode.Create truncates an existing file, so each run replaces the previous cache.
            FileStream file = new(Path.Combine(basePath, $"{nameof(CacheHistorySingleFile)}.bin"), FileMode.Create, FileAccess.Write);
            int countResult = 0;
            float lastprecent = 0;
            try
            {
                while (true)
                {
                    // Returning here still runs the finally block, leaving a partly written but
                    // closed file.
                    if (token.IsCancellationRequested)
                        return;

                    var needUpdate = list.Where(a => !a.Finished).ToArray();

                    if (!needUpdate.Any())
                    {
                        progress?.Report($"{nameof(CacheHistorySingleFile)}:{1}:{countResult}:{1}");
                        break;
                    }

                    var needCacheUpdate = needUpdate.Where(a => a.NeedUpdateCache).ToArray();

                    if (needCacheUpdate.Any())
                    {
                        // Contexts that need no wait get a null event and are updated in turn. The
                        // rest share one countdown sized to their count, and the loop blocks until
                        // each signals. Wait(token) throws on cancellation, which the outer catch
                        // logs.
                        var needWaitCache = needCacheUpdate.Where(a => a.NeedWaitCache).ToArray();

                        foreach (var item in needCacheUpdate.Except(needWaitCache))
                            item.UpdateCache(null);

                        if (needWaitCache.Any())
                        {
                            using CountdownEvent countdownEvent = new(needWaitCache.Length);
                            foreach (var item in needWaitCache)
                                item.UpdateCache(countdownEvent);
                            countdownEvent.Wait(token);
                        }
                    }

                    if (token.IsCancellationRequested)
                        return;

                    // Picks the earliest NextTime among unfinished contexts. The strict comparison
                    // keeps the first in list order on ties, so with equal times the earlier
                    // symbol's record is written first.
                    var minDate = DateTime.MaxValue;
                    SymbolStreamReaderContext? context = null;
                    foreach (var item in needUpdate)
                    {
                        if (minDate > item.NextTime)
                        {
                            context = item;
                            minDate = item.NextTime;
                        }
                    }

                    if (token.IsCancellationRequested)
                        return;

                    var holder = context!.GetHolder();
                    // Base128 length prefixes let a reader split the stream back into individual
                    // records.
                    Serializer.SerializeWithLengthPrefix(file, holder, PrefixStyle.Base128);
                    countResult++;

                    // Fraction of the requested range covered so far: for example, from 00:00 to
                    // 10:00 with a quote at 02:30 gives 0.25.
                    float percent = ((float)(holder.QuoteTime - from).Ticks) / ((float)(to - from).Ticks);
                    // Reports only when progress has advanced by at least 0.0001, so there are
                    // about ten thousand reports over the full range at most.
                    if (percent - lastprecent >= 0.0001)
                    {
                        lastprecent = percent;
                        progress?.Report($"{nameof(CacheHistorySingleFile)}:{percent}:{countResult}:{1}");
                    }
                }
            }
            finally
            {
                file.Flush();
                file.Close();
                file.Dispose();

                // Contexts are disposed after the file, whether the loop ended, returned or threw.
                foreach (var item in list)
                    item.Dispose();
            }
        }
        catch (Exception ex)
        {
            // Exceptions are logged and not rethrown, so callers see a failure only as a missing
            // final progress report.
            Core.Instance.Loggers.Log(ex);
        }
    }
}

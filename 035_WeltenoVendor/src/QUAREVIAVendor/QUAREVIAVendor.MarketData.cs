/*
 * Turns real-time market-data messages and option calculation reports into platform messages, and
 * describes and serves history requests. ProcessRealTimeMarketData reads one message per contract
 * and, depending on which subscription maps hold the contract, emits day-bar statistics, trades,
 * level-one quotes and level-two items, with prices scaled by the contract's CorrectPriceScale.
 * Level-two depth is first synthesized from best bid and ask, and StopGenerateLeve2FromLevel1
 * switches a symbol to real depth the first time real book data arrives, after which synthetic
 * items are no longer pushed for it. State kept across calls includes the last trade timestamp per
 * symbol, the last merged level-one quote per contract and the ids of open detailed-DOM items per
 * symbol and price, which lets snapshot levels close stale items. LoadHistory checks retention
 * windows before passing requests to the tick, quote or bar loaders.
 */
extern alias protobufnet;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Collections.Concurrent;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Storage.InMemory;
using TradingPlatform.BusinessLayer.Utils.Storage;
using System.Runtime.CompilerServices;
using static MarketData2.OptionCalculationReport;
using static MarketData2.Quote;
using static Metadata2.ContractMetadata;
using System.Text.Json;
using System.Dynamic;
using Google.Protobuf;
using System.Xml.Linq;

namespace QUAREVIAVendor
{
    public sealed partial class QUAREVIAVendor : Vendor
    {
        /// <summary>
        /// Handles one real-time message for a contract in three independent passes: market values,
        /// then the quote list in order, then detailed depth. Each pass emits only for the
        /// subscription maps that hold the contract.
        /// </summary>
        void ProcessRealTimeMarketData(MarketData2.RealTimeMarketData realTimeMarketData)
        {
            // A contract without cached metadata is dropped entirely, because every price needs
            // its CorrectPriceScale; this cache is keyed by contract id, while LoadHistory uses a
            // separate cache keyed by symbol id.
            if (!contractsMetadataCacheByContractId.TryGetValue(realTimeMarketData.ContractId, out var contractMetadata))
                return;

            if (realTimeMarketData.MarketValues.Any())
            {
                // Day statistics go only to the day-bar subscription, and each of the three
                // lookups below pushes its own DayBar, so a consumer receives partial bars that
                // each fill only some fields.
                if (subscribeDayBarSymbolIdsByContract.TryGetValue(realTimeMarketData.ContractId, out var symbolId))
                {
                    // DayIndex 0 supplies the session fields. A field the message does not carry,
                    // as reported by its ShouldSerialize check, becomes NaN rather than zero, so
                    // absent and zero stay distinct; volume is not scaled.
                    var openDayMarketValues = realTimeMarketData.MarketValues.FirstOrDefault(x => x.DayIndex == 0);
                    if (openDayMarketValues != null)
                    {
                        // Stamped with the current UTC time rather than a time taken from the
                        // message.
                        PushMessage(new DayBar(symbolId, Core.Instance.TimeUtils.DateTimeUtcNow)
                        {
                            Open = openDayMarketValues.ShouldSerializeScaledOpenPrice() ? openDayMarketValues.ScaledOpenPrice * contractMetadata.CorrectPriceScale : double.NaN,
                            High = openDayMarketValues.ShouldSerializeScaledHighPrice() ? openDayMarketValues.ScaledHighPrice * contractMetadata.CorrectPriceScale : double.NaN,
                            Low = openDayMarketValues.ShouldSerializeScaledLowPrice() ? openDayMarketValues.ScaledLowPrice * contractMetadata.CorrectPriceScale : double.NaN,
                            Volume = openDayMarketValues.TotalVolume != null ? openDayMarketValues.TotalVolume.ToDouble() : double.NaN,
                            PrevSettlementPrice = openDayMarketValues.ShouldSerializeScaledYesterdaySettlement() ? openDayMarketValues.ScaledYesterdaySettlement * contractMetadata.CorrectPriceScale : double.NaN
                        });
                    }

                    // The entry with DayIndex -1 supplies only PreviousClose, and nothing is
                    // pushed when it carries no close price.
                    var closeDayMarketValues = realTimeMarketData.MarketValues.FirstOrDefault(x => x.DayIndex == -1);
                    if (closeDayMarketValues != null && closeDayMarketValues.ShouldSerializeScaledClosePrice())
                        PushMessage(new DayBar(symbolId, Core.Instance.TimeUtils.DateTimeUtcNow)
                        {
                            PreviousClose = closeDayMarketValues.ScaledClosePrice * contractMetadata.CorrectPriceScale
                        });

                    // Open interest comes from the entry with the highest DayIndex that carries
                    // it: with entries 0 and -1 both present, day 0 wins; if only -1 has it, that
                    // value is used.
                    var openInterestValues = realTimeMarketData.MarketValues
                        .Where(x => x.OpenInterest != null)
                        .OrderByDescending(x => x.DayIndex)
                        .FirstOrDefault();
                    if (openInterestValues != null)
                        PushMessage(new DayBar(symbolId, Core.Instance.TimeUtils.DateTimeUtcNow)
                        {
                            OpenInterest = openInterestValues.OpenInterest.ToDouble(),
                        });
                }
            }

            if (realTimeMarketData.Quotes.Any())
            {
                // Shared by all quotes of the message: a quote without its own UTC time reuses the
                // last time seen earlier in the same list, and before any timed quote it holds the
                // default DateTime with zero ticks. Quote times are milliseconds added to
                // baseTime.
                var dateTime = new DateTime();
                foreach (var quote in realTimeMarketData.Quotes)
                {
                    // The decimal round trip rounds the scaled product; for a double product the
                    // conversion keeps at most 15 significant digits, so binary noise such as
                    // 0.30000000000000004 comes out as 0.3.
                    var price = (double)(decimal)(quote.ScaledPrice * contractMetadata.CorrectPriceScale);

                    if (quote.ShouldSerializeQuoteUtcTime())
                        dateTime = baseTime.AddMilliseconds(quote.QuoteUtcTime);

                    switch ((MarketData2.Quote.Type)quote.type)
                    {
                        case MarketData2.Quote.Type.TypeTrade:
                            // Trades and trade indicators go only to symbols with a Q3
                            // subscription for this contract.
                            if (!subscribeQ3SymbolIdsByContract.TryGetValue(realTimeMarketData.ContractId, out var symbolId))
                                break;

                            var isNeedToSendLast = true;
                            // The first trade seen for a symbol only seeds its timestamp and is
                            // not sent as a Last.
                            if (!lastQuoteInfos.TryGetValue(symbolId, out var lastQuoteInfo))
                            {
                                lastQuoteInfos.Add(symbolId, lastQuoteInfo = new LastQuoteInfo());
                                isNeedToSendLast = false;
                            }

                            //FIX для ситуации когда прилетают два кота с одним timestamp, в стабле нельзя чтоб данные соханялись с одинаковым временем, если так делать они будут перетирать друг друга. Ибо хранит в Dictionary. 
                            if (lastQuoteInfo.Timestamp >= dateTime.Ticks)
                            {
                                // Each trade must get a strictly increasing time, so one stamped
                                // at or before the previous timestamp is moved one tick (100 ns)
                                // past it. For example, two trades both stamped T end up at T and
                                // T plus one tick. While IsQuoteWithUniqueTimeWasSent is false,
                                // such shifted trades are withheld.
                                dateTime = new DateTime(lastQuoteInfo.Timestamp + 1, DateTimeKind.Utc);
                                if (!lastQuoteInfo.IsQuoteWithUniqueTimeWasSent)
                                    isNeedToSendLast = false;
                            }

                            // Recorded even when the trade is withheld, so the next trade is
                            // compared against this one.
                            lastQuoteInfo.Timestamp = dateTime.Ticks;

                            if (isNeedToSendLast)
                            {
                                lastQuoteInfo.IsQuoteWithUniqueTimeWasSent = true;
                                // Volume is passed through unscaled; only prices use
                                // CorrectPriceScale.
                                var trade = new Last(symbolId, price, quote.Volume.ToDouble(), dateTime)
                                {
                                    AggressorFlag = GetAggressorFlag((MarketData2.Quote.SalesCondition)quote.sales_condition)
                                };
                                if (quote.TradeAttributes != null)
                                {
                                    // Buyer and seller names come from the contributor cache and
                                    // fall back to the numeric contributor id as text when
                                    // unknown.
                                    trade.TradeId = quote.TradeAttributes.MatchId;

                                    trade.Buyer = contributorMetadataCache.TryGetValue(
                                        quote.TradeAttributes.Buyer, out var contributorMetadata)
                                        ? contributorMetadata.Name
                                        : $"{quote.TradeAttributes.Buyer}";

                                    trade.Seller = contributorMetadataCache.TryGetValue(
                                        quote.TradeAttributes.Seller, out contributorMetadata)
                                        ? contributorMetadata.Name
                                        : $"{quote.TradeAttributes.Seller}";
                                }
                                // The trade is also stored in the symbol's last-trade storage when
                                // one exists, before it is pushed.
                                if (lastStorages.TryGetValue(symbolId, out var storage))
                                {
                                    storage.Put(trade);
                                }

                                PushMessage(trade);
                            }
                            // Indicator flags turn the trade price into day-bar fields stamped
                            // with the trade time. They are pushed even when the Last itself was
                            // withheld above.
                            if (quote.Indicators != null)
                                foreach (var indicator in quote.Indicators)
                                    switch ((MarketData2.Quote.Indicator)indicator)
                                    {
                                        case MarketData2.Quote.Indicator.IndicatorOpen:
                                            PushMessage(new DayBar(symbolId, dateTime)
                                            {
                                                Open = price
                                            });
                                            break;
                                        case MarketData2.Quote.Indicator.IndicatorHigh:
                                            PushMessage(new DayBar(symbolId, dateTime)
                                            {
                                                High = price
                                            });
                                            break;
                                        case MarketData2.Quote.Indicator.IndicatorLow:
                                            PushMessage(new DayBar(symbolId, dateTime)
                                            {
                                                Low = price
                                            });
                                            break;
                                        // IndicatorPast fills PreviousClose.
                                        case MarketData2.Quote.Indicator.IndicatorPast:
                                            PushMessage(new DayBar(symbolId, dateTime)
                                            {
                                                PreviousClose = price
                                            });
                                            break;
                                    }

                            break;
                        // Best bid and best ask each update one side of a level-one quote merged
                        // with the last quote kept for the contract. The other side is copied from
                        // it, or is NaN when none exists yet; for example, a best ask of 101 after
                        // a best bid of 100 yields bid 100 and ask 101.
                        case MarketData2.Quote.Type.TypeBestbid:
                            if (subscribeQ1SymbolIdsByContract.TryGetValue(realTimeMarketData.ContractId, out var symbolIdQ1))
                            {
                                Quote newQuote;
                                if (lastQuotesForSymbol.TryGetValue(contractMetadata.ContractId, out var lastQ1Quote))
                                    newQuote = new Quote(symbolIdQ1, price, quote.Volume.ToDouble(), lastQ1Quote.Ask, lastQ1Quote.AskSize, dateTime);
                                else
                                    newQuote = new Quote(symbolIdQ1, price, quote.Volume.ToDouble(), double.NaN, double.NaN, dateTime);

                                // Stored before pushing so the next best-side update merges with
                                // this one.
                                lastQuotesForSymbol[contractMetadata.ContractId] = newQuote;
                                PushMessage(newQuote);
                            }

                            // Until the symbol has switched to real depth, best bid and ask also
                            // feed one synthetic level-two item per side with id
                            // GENERATED_FROM_LEVEL1, closed when its volume is zero or negative.
                            if (subscribeQ2SymbolIdsByContract.TryGetValue(realTimeMarketData.ContractId, out symbolIdQ1) && !stopGenerateLeve2FromLevel1SymbolIds.Contains(symbolIdQ1))
                                PushMessage(new Level2Quote(QuotePriceType.Bid, symbolIdQ1, GENERATED_FROM_LEVEL1, price, quote.Volume.ToDouble(), dateTime)
                                {
                                    Closed = quote.Volume.ToDouble() <= 0
                                });

                            break;
                        case MarketData2.Quote.Type.TypeBestask:
                            if (subscribeQ1SymbolIdsByContract.TryGetValue(realTimeMarketData.ContractId, out var symbolIdQ1ba))
                            {
                                Quote newQuote;
                                if (lastQuotesForSymbol.TryGetValue(contractMetadata.ContractId, out var lastQ1Quote))
                                    newQuote = new Quote(symbolIdQ1ba, lastQ1Quote.Bid, lastQ1Quote.BidSize, price, quote.Volume.ToDouble(), dateTime);
                                else
                                    newQuote = new Quote(symbolIdQ1ba, double.NaN, double.NaN, price, quote.Volume.ToDouble(), dateTime);

                                lastQuotesForSymbol[contractMetadata.ContractId] = newQuote;
                                PushMessage(newQuote);
                            }

                            if (subscribeQ2SymbolIdsByContract.TryGetValue(realTimeMarketData.ContractId, out symbolIdQ1ba) && !stopGenerateLeve2FromLevel1SymbolIds.Contains(symbolIdQ1ba))
                                PushMessage(new Level2Quote(QuotePriceType.Ask, symbolIdQ1ba, GENERATED_FROM_LEVEL1, price, quote.Volume.ToDouble(), dateTime)
                                {
                                    Closed = quote.Volume.ToDouble() <= 0
                                });

                            break;
                        // Real bid and ask updates switch the symbol away from synthetic depth.
                        // They then keep one item per side and price, identified by VENDOR_NAME
                        // and the unscaled price, so a later update at the same price replaces it
                        // and a non-positive volume closes it.
                        case MarketData2.Quote.Type.TypeBid:
                            if (subscribeQ2SymbolIdsByContract.TryGetValue(realTimeMarketData.ContractId, out var q2SymbolId))
                            {
                                StopGenerateLeve2FromLevel1(q2SymbolId, dateTime);

                                PushMessage(new Level2Quote(QuotePriceType.Bid, q2SymbolId, $"{VENDOR_NAME}_{quote.ScaledPrice}", price, quote.Volume.ToDouble(), dateTime)
                                {
                                    Closed = quote.Volume.ToDouble() <= 0
                                });
                            }

                            break;
                        case MarketData2.Quote.Type.TypeAsk:
                            if (subscribeQ2SymbolIdsByContract.TryGetValue(realTimeMarketData.ContractId, out var q2aSymbolId))
                            {
                                StopGenerateLeve2FromLevel1(q2aSymbolId, dateTime);

                                PushMessage(new Level2Quote(QuotePriceType.Ask, q2aSymbolId, $"{VENDOR_NAME}_{quote.ScaledPrice}", price, quote.Volume.ToDouble(), dateTime)
                                {
                                    Closed = quote.Volume.ToDouble() <= 0
                                });
                            }

                            break;
                        // Settlement quotes are ignored; unknown types are only logged.
                        case MarketData2.Quote.Type.TypeSettlement:
                            break;
                        default:
                            Core.Instance.Loggers.Log($"Unknown quote type quote.type={quote.type}", LoggingLevel.Info);
                            break;
                    }
                }

            }

            // Detailed depth needs a Q2 subscription and also ends synthetic level-two generation.
            // Its messages are stamped with the current UTC time, not a quote time.
            if (realTimeMarketData.DetailedDom != null && subscribeQ2SymbolIdsByContract.TryGetValue(realTimeMarketData.ContractId, out var symbolIdDomQuote))
            {
                StopGenerateLeve2FromLevel1(symbolIdDomQuote, Core.Instance.TimeUtils.DateTimeUtcNow);
                // A snapshot starts with a DOMQuote that carries no items, before its levels are
                // applied.
                if (realTimeMarketData.DetailedDom.IsSnapshot)
                {
                    DOMQuote domQuote = new DOMQuote(symbolIdDomQuote, Core.Instance.TimeUtils.DateTimeUtcNow);
                    PushMessage(domQuote);
                }

                foreach (var priceLevel in realTimeMarketData.DetailedDom.PriceLevels)
                {
                    // Any side value other than 1 is treated as ask.
                    QuotePriceType quotePriceType = priceLevel.Side == 1 ? //1 - DetailedDomSide.Bid, 2 - DetailedDomSide.Ask
                                                    QuotePriceType.Bid : QuotePriceType.Ask;
                    double price = (double)(decimal)(priceLevel.ScaledPrice * contractMetadata.CorrectPriceScale);

                    // For a snapshot level, every item id still tracked at that scaled price is
                    // closed before the new orders are added. The side of a tracked id is not
                    // recorded, so a close goes out on both bid and ask. The price entry is then
                    // dropped, and so is the symbol entry once it is empty.
                    if (priceLevel.IsSnapshot && existedLevel2ItemsIdsByPrice.TryGetValue(symbolIdDomQuote, out var level2ItemsIdsByPrice) &&
                        level2ItemsIdsByPrice.TryGetValue(priceLevel.ScaledPrice, out var ids))
                    {
                        foreach (string id in ids)
                        {
                            PushMessage(new Level2Quote(QuotePriceType.Bid, symbolIdDomQuote, id, price, double.NaN, Core.Instance.TimeUtils.DateTimeUtcNow)
                            {
                                Closed = true
                            });

                            PushMessage(new Level2Quote(QuotePriceType.Ask, symbolIdDomQuote, id, price, double.NaN, Core.Instance.TimeUtils.DateTimeUtcNow)
                            {
                                Closed = true
                            });
                        }

                        level2ItemsIdsByPrice.Remove(priceLevel.ScaledPrice);

                        if (!level2ItemsIdsByPrice.Any())
                            existedLevel2ItemsIdsByPrice.Remove(symbolIdDomQuote);
                    }

                    foreach (var detailOrder in priceLevel.Orders)
                    {
                        // Remove and move-from-price operations close the item. Any other
                        // operation keeps it open, with its queue position as Priority.
                        Level2Quote level2Quote = new Level2Quote(quotePriceType, symbolIdDomQuote, detailOrder.DetailedDomOrderId, price, detailOrder.Volume.ToDouble(), Core.Instance.TimeUtils.DateTimeUtcNow)
                        {
                            Closed = (MarketData2.DetailedDOMOrder.Operation)detailOrder.operation == MarketData2.DetailedDOMOrder.Operation.OperationRemove ||
                                     (MarketData2.DetailedDOMOrder.Operation)detailOrder.operation == MarketData2.DetailedDOMOrder.Operation.OperationMoveFromPrice,
                            Priority = (long)detailOrder.OrderIndex
                        };

                        // Broker is set only when the order carries a contributor id, using the
                        // cached name or the id as text.
                        if (detailOrder.ShouldSerializeContributorId())
                            level2Quote.Broker = contributorMetadataCache.TryGetValue(detailOrder.ContributorId, out var contributorMetadata)
                                ? contributorMetadata.Name
                                : $"{detailOrder.ContributorId}";

                        //Add|Remove items ids for closing.
                        if (level2Quote.Closed)
                        {
                            // Closing removes the id from the symbol's tracked set for that price
                            // and prunes empty price and symbol entries, so
                            // existedLevel2ItemsIdsByPrice holds only items still open.
                            if (existedLevel2ItemsIdsByPrice.TryGetValue(symbolIdDomQuote, out var closeOfItemsByPrice)
                                && closeOfItemsByPrice.TryGetValue(priceLevel.ScaledPrice, out var close))
                            {
                                close.Remove(level2Quote.Id);

                                if (!close.Any())
                                    closeOfItemsByPrice.Remove(priceLevel.ScaledPrice);

                                if (!closeOfItemsByPrice.Any())
                                    existedLevel2ItemsIdsByPrice.Remove(symbolIdDomQuote);
                            }
                        }
                        else
                        {
                            // An open item is added to the set for its symbol and scaled price;
                            // the nested dictionary and set are created on first use, and an id
                            // already present leaves the set unchanged.
                            if (!existedLevel2ItemsIdsByPrice.TryGetValue(symbolIdDomQuote, out var existedItemsIdsByPrice))
                                existedLevel2ItemsIdsByPrice[symbolIdDomQuote] = existedItemsIdsByPrice = new Dictionary<long, HashSet<string>>();

                            if (!existedItemsIdsByPrice.TryGetValue(priceLevel.ScaledPrice, out var existedItemsIds))
                            {
                                existedItemsIds = new HashSet<string>();

                                existedItemsIdsByPrice[priceLevel.ScaledPrice] = existedItemsIds;
                            }

                            existedItemsIds.Add(level2Quote.Id);
                        }

                        // Every order is pushed, open or closed, after tracking is updated.
                        PushMessage(level2Quote);
                    }
                }
            }
        }



        
        /// <summary>
        /// A report carrying Details is treated as a failed greeks subscription and is only logged.
        /// Otherwise each value is matched by its strike contract id to a Q3 subscription and
        /// cached metadata, and its greeks go out as one DayBar; all bars from one report share one
        /// timestamp.
        /// </summary>
        void ProcessOptionsCalculationReports(List<MarketData2.OptionCalculationReport> optionCalculationReports)
        {
            foreach (var optionCalculationValues in optionCalculationReports)
                if (optionCalculationValues.Details != null)
                {
                    Core.Instance.Loggers.Log($"QUAREVIA: unsuccessful subscribe to options calculate greeks - " + optionCalculationValues.Details.text, LoggingLevel.Info);
                }
                else
                {
                    var dateTime = Core.Instance.TimeUtils.DateTimeUtcNow;

                    foreach (var optionCalculationValue in optionCalculationValues.Values)
                    {
                        if (subscribeQ3SymbolIdsByContract.TryGetValue(optionCalculationValue.StrikeContractId, out var symbolId)
                            && contractsMetadataCacheByContractId.TryGetValue(optionCalculationValue.StrikeContractId, out var contractMetadata))
                        {
                            // Each greek and the implied volatility is multiplied by the
                            // contract's CorrectPriceScale, as prices are, and becomes NaN when
                            // the value does not carry it.
                            var dayBar = new DayBar(symbolId, dateTime)
                            {
                                Vega = optionCalculationValue.ShouldSerializeVega() ? optionCalculationValue.Vega * contractMetadata.CorrectPriceScale : double.NaN,
                                Theta = optionCalculationValue.ShouldSerializeTheta() ? optionCalculationValue.Theta * contractMetadata.CorrectPriceScale : double.NaN,
                                Gamma = optionCalculationValue.ShouldSerializeGamma() ? optionCalculationValue.Gamma * contractMetadata.CorrectPriceScale : double.NaN,
                                Rho = optionCalculationValue.ShouldSerializeRho() ? optionCalculationValue.Rho * contractMetadata.CorrectPriceScale : double.NaN,
                                Delta = optionCalculationValue.ShouldSerializeDelta() ? optionCalculationValue.Delta * contractMetadata.CorrectPriceScale : double.NaN,
                                IV = optionCalculationValue.ShouldSerializeImpliedVolatility() ? optionCalculationValue.ImpliedVolatility * contractMetadata.CorrectPriceScale : double.NaN
                            };

                            PushMessage(dayBar);
                        }
                    }
                }
        }

        /// <summary>
        /// Switches a symbol from synthetic to real depth. HashSet.Add returns false when the
        /// symbol is already present, so the item-less DOMQuote is pushed only on the first call
        /// for a symbol while it stays in the set, and later calls do nothing.
        /// </summary>
        void StopGenerateLeve2FromLevel1(string symbolId, DateTime quoteDateTime)
        {
            if (!stopGenerateLeve2FromLevel1SymbolIds.Add(symbolId))
                return;

            PushMessage(new DOMQuote(symbolId, quoteDateTime));
        }

        /// <summary>
        /// Offers tick history for trades and bid/ask, and time bars at 1 minute, 5 minutes, 1 day
        /// and 1 month built from trades only.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            var result = new HistoryMetadata();
            result.AllowedAggregations = new string[] { "Tick", "Time" };

            result.AllowedPeriodsHistoryAggregationTime = new[]
            {
                Period.MIN1,
                Period.MIN5,
                Period.DAY1,
                Period.MONTH1
            };

            result.AllowedHistoryTypesHistoryAggregationTime = new[]
            {
                HistoryType.Last
            };
            result.AllowedHistoryTypesHistoryAggregationTick = new[]
            {
                HistoryType.Last,
                HistoryType.Quote
            };

            // Tick history is requested in one-hour steps, while the day step spans about ten
            // years (3650 days).
            result.DownloadingStep_Tick = TimeSpan.FromHours(1);
            result.DownloadingStep_Day = TimeSpan.FromDays(10 * 365);


            //NOTE: Корректируем результат только для минутных баров на 1 минуту. 
            //NOTE: QUAREVIA при запросе истории за указанный период, не добавляет бар закрытие которого равно периоду EndTime.
            //Сам же EndTime корректно добавляется при обычной инициализации по количеству баров.
            //Данное поведение не меняем, так как оно может быть ожидаемым/корректным при запросах конкретного периода с диапазоном NtoN.
            //Очень хрупкая реализация.
            // Left out: a per-period offset (1 minute for 1-minute bars); this program's BarTimeCorrectionHandler takes
            // (symbol, bar time, out corrected time) and is not told the bar period.
            // result.BarTimeCorrectionHandler = barPeriod => barPeriod == Period.MIN1 ? new TimeSpan(0, 1, 0) : new TimeSpan(0, 0, 0);

            return result;
        }

        /// <summary>
        /// Returns history only for symbols with cached contract metadata, and only when the
        /// requested range ends inside the retention window for its kind; any other request yields
        /// an empty list. Only ToTime is tested, so a range that starts before the window but ends
        /// inside it is passed on whole.
        /// </summary>
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            if (!contractsMetadataCache.TryGetValue(requestParameters.SymbolId, out var contractMetadata))
                return new List<IHistoryItem>();

            switch (requestParameters.Aggregation)
            {
                case HistoryAggregationTick htick:
                    // Tick requests ending more than 30 days before now return nothing. Trades go
                    // to LoadLastTicksHistory and bid/ask to LoadBidAskHistory.
                    if (requestParameters.ToTime < Core.Instance.TimeUtils.DateTimeUtcNow.AddDays(-30))
                        return new List<IHistoryItem>();

                    switch (htick.HistoryType)
                    {
                        case HistoryType.Last:
                            return LoadLastTicksHistory(requestParameters, contractMetadata);
                        case HistoryType.Quote:
                            return LoadBidAskHistory(requestParameters, contractMetadata);
                        default:
                            return new List<IHistoryItem>();
                    }
                case HistoryAggregationTime htime:
                    switch (htime.HistoryType)
                    {
                        case HistoryType.Last:
                            // Periods shorter than one day, such as MIN1 or MIN5, are refused when
                            // the range ends more than 90 days ago. DAY1 equals one day, so it
                            // falls under the three-year limit below, as MONTH1 does.
                            if (htime.Period.Ticks < TimeSpan.FromDays(1).Ticks &&
                                requestParameters.ToTime < Core.Instance.TimeUtils.DateTimeUtcNow.AddDays(-90))//По не проверенной информации срок хранения минутных баров последних 60 - 90 тиков.
                                return new List<IHistoryItem>();

                            if (htime.Period.Ticks >= TimeSpan.FromDays(1).Ticks &&
                                requestParameters.ToTime < Core.Instance.TimeUtils.DateTimeUtcNow.AddYears(-3))//По не проверенной информации срок хранения последний 3 года для дней.
                                return new List<IHistoryItem>();

                            // Only trade-based bars are loaded; other time history types return an
                            // empty list.
                            return LoadBarHistory(requestParameters, contractMetadata);
                        default:
                            return new List<IHistoryItem>();
                    }
                default:
                    return new List<IHistoryItem>();
            }
        }
    }
}

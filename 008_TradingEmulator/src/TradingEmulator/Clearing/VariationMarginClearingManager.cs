/*
 * Variation-margin clearing. When clearing starts, it queues an immediate-or-cancel order for
 * every open position, on the opposite side and for the full quantity, tagged with a boolean
 * setting. When clearing ends, if extra quotes are enabled and any position remains, it appends
 * two synthetic quotes for the symbol. The first has one ask and one bid at the previously seen
 * top prices; the second has empty ask and bid lists. Each call then records the current quote's
 * top prices for the next one.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EmulatorBasedHelper;
using TradingEmulator.PositionKeeping;
using TradingEmulator.OrderMatching;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingEmulator.Clearing
{
    internal sealed class VariationMarginClearingManager : ClearingManagerBase
    {
        #region Private fields

        private readonly bool generateAdditionalQuotes;

        /// <summary>
        /// Top-of-book prices from the previous call, or 0 when that side was empty.
        /// </summary>
        private double lastAskPrice;
        private double lastBidPrice;

        #endregion

        #region Constructors

        public VariationMarginClearingManager(MessageSessionsContainer sessionsContainer, bool generateAdditionalQuotesForClearing) : base(sessionsContainer)
        {
            generateAdditionalQuotes = generateAdditionalQuotesForClearing;
        }

        #endregion

        internal override IEnumerable<Message> 낿(DomWrapper dom, IEnumerable<PositionKeeper> positionGroups, OrderMatching.OrderMatchingEngine requestProcessor, ICollection<DomWrapper> additionalQuotes)
        {
            var isClearingNow = IsActivateClearing(dom);

            if (IsClearingNow != isClearingNow)
            {
                if (isClearingNow)
                {
                    foreach (var position in positionGroups)
                    {
                        foreach (var innerItem in position.AllPositions)
                        {
                            // Orders are only queued here; the matching engine handles them later.
                            // Under IOC, any part that is not filled at once is cancelled instead
                            // of resting.
                            requestProcessor.EnqueueRequest(new PlaceOrderRequestParameters
                            {
                                SymbolId = innerItem.SymbolId,
                                AccountId = innerItem.AccountId,
                                PositionId = innerItem.PositionId,
                                OrderTypeId = a.aa.낷(),
                                Quantity = innerItem.Quantity,
                                Side = innerItem.Side is Side.Buy ? Side.Sell : Side.Buy,
                                TimeInForce = TimeInForce.IOC,
                                AdditionalParameters = new List<SettingItem> { new SettingItemBoolean(a.aa.냖(), true, 0) },
                            });
                        }
                    }
                }
                else if (generateAdditionalQuotes && positionGroups.Any(x => x.AllPositions.Any()))
                {
                    // Each side is a single level of int.MaxValue size at the last recorded price,
                    // so quantity is never limited by depth.
                    additionalQuotes.Add(new DomWrapper
                    {
                        SymbolId = dom.SymbolId,
                        QuoteTime = dom.QuoteTime,
                        Asks = new List<PriceLevelItem>
                        {
                            new()
                            {
                                Id = a.aa.냹(),
                                Price = lastAskPrice,
                                Size = int.MaxValue,
                            },
                        },
                        Bids = new List<PriceLevelItem>
                        {
                            new()
                            {
                                Id = a.aa.냹(),
                                Price = lastBidPrice,
                                Size = int.MaxValue,
                            },
                        },
                    });
                    // Follows the priced quote at the same time, with both sides empty.
                    additionalQuotes.Add(new DomWrapper
                    {
                        SymbolId = dom.SymbolId,
                        QuoteTime = dom.QuoteTime,
                        Asks = new List<PriceLevelItem>(),
                        Bids = new List<PriceLevelItem>(),
                    });
                }

                IsClearingNow = isClearingNow;
            }

            // Runs after the transition logic, so the synthetic quotes above carry the previous
            // quote's prices, not this one's. An empty side stores 0.
            lastAskPrice = dom?.Asks?.FirstOrDefault()?.Price ?? 0;
            lastBidPrice = dom?.Bids?.FirstOrDefault()?.Price ?? 0;

            return Array.Empty<Message>();
        }
    }
}

/*
 * Futures-delivery clearing, run once per quote. First it expires tracked delivered assets that
 * are at least deliveryDays old and emits a MessageCloseDeliveredAsset for each expired id. Then,
 * only when clearing starts, it collects every position group's 낿 results at the quote time. It
 * returns all of them and keeps the MessageOpenDeliveredAsset ones for later expiry. In the
 * returned list, close messages always come before new ones.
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
    internal sealed class FutureDeliveryClearingManager : ClearingManagerBase
    {
        #region Private fields

        private readonly int deliveryDays;
        /// <summary>
        /// Delivered assets still open; an entry leaves once the quote time is deliveryDays past
        /// its CreationTime.
        /// </summary>
        private readonly List<MessageOpenDeliveredAsset> openDeliveredAssets;
        
        #endregion

        #region Constructors

        public FutureDeliveryClearingManager(MessageSessionsContainer sessionsContainer, int deliveryDays) : base(sessionsContainer)
        {
            openDeliveredAssets = new List<MessageOpenDeliveredAsset>();
            this.deliveryDays = deliveryDays;
        }

        #endregion

        internal override IEnumerable<Message> 낿(DomWrapper dom, IEnumerable<PositionKeeper> positionGroups, OrderMatching.OrderMatchingEngine requestProcessor, ICollection<DomWrapper> additionalQuotes)
        {
            var resultList = new List<Message>();

            // Age is measured against the quote time, so with deliveryDays 0 every tracked asset
            // expires on the next call. ToArray takes a snapshot, so the list is not changed while
            // the filter enumerates it.
            var itemsForRemove = openDeliveredAssets.Where(x => dom.QuoteTime - x.CreationTime >= TimeSpan.FromDays(deliveryDays)).ToArray();
            foreach (var item in itemsForRemove)
            {
                openDeliveredAssets.Remove(item);
            }

            resultList.AddRange(itemsForRemove.Select(x => new MessageCloseDeliveredAsset {Id = x.Id}));
            
            var isClearingNow = IsActivateClearing(dom);

            // Work happens only on a change of state; leaving clearing just resets the flag.
            if (IsClearingNow != isClearingNow)
            {
                if (isClearingNow)
                {
                    var deliveredItems = positionGroups.SelectMany(x => x.낿(dom.QuoteTime)).ToArray();
                    // Other message types are returned but not tracked, so they never produce a
                    // close message.
                    openDeliveredAssets.AddRange(deliveredItems.OfType<MessageOpenDeliveredAsset>());
                    resultList.AddRange(deliveredItems);
                }

                IsClearingNow = isClearingNow;
            }

            return resultList;
        }
    }
}

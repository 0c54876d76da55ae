namespace GateIOVendor.API.Spot
{
    using System;
    using Newtonsoft.Json;
    using TradingPlatform.BusinessLayer;

    using GateIOVendor.API.Messages;

    /// <summary>
    /// Base class for public requests.
    /// </summary>
    /// <seealso cref="GateIOWebSocketRequest" />
    internal class GateIOPublicRequest : GateIOWebSocketRequest
    {
        /// <summary>
        /// Public requests start with their own Event value, distinct from the authenticated base.
        /// </summary>
        public GateIOPublicRequest()
        {
            this.Event = a.ac.낭낫();
        }
    }

    /// <summary>
    /// A group of subscriptions and its data.
    /// </summary>
    internal class GateIOSpotSubscriptionsGroup
    {
        /// <summary>
        /// Gets the count of subscriptions to this group.
        /// </summary>
        /// <value>
        /// The count of subscriptions to this group.
        /// </value>
        public int SubscriptionsCount => this.subscriptions.Count;

        public readonly GateIOSubscriptionRequest Request;
        /// <summary>
        /// HashSet, so adding a type already present is a no-op and SubscriptionsCount counts
        /// distinct types.
        /// </summary>
        protected readonly System.Collections.Generic.HashSet<GateIOVendor.API.GateIOSubscriptionType> subscriptions;

        private GateIOSpotTicker ticker;
        /// <summary>
        /// Gets the ticker.
        /// </summary>
        public GateIOSpotTicker Ticker { get => ticker; private set => ticker = value; }


        /// <summary>
        /// Initializes a new instance of the <see cref="GateIOSpotSubscriptionsGroup"/> class.
        /// </summary>
        /// <param name="request">Command name.</param>
        public GateIOSpotSubscriptionsGroup(GateIOSubscriptionRequest request)
        {
            this.subscriptions = new System.Collections.Generic.HashSet<GateIOVendor.API.GateIOSubscriptionType>();
            this.Request = request;
        }

        /// <summary>
        /// Adds the specified subscription.
        /// </summary>
        /// <param name="subscription">The subscription.</param>
        public void AddSubscription(GateIOVendor.API.GateIOSubscriptionType subscription)
        {
            // A ticker subscription seeds Ticker from the request when the request is itself a
            // ticker item, before the type is recorded.
            if (subscription == GateIOVendor.API.GateIOSubscriptionType.Ticker)
                if (this.Request is GateIOTickerItem tickerItem)
                    this.UpdateTicker(tickerItem);

            this.subscriptions.Add(subscription);
        }

        /// <summary>
        /// Removes the specified subscription.
        /// </summary>
        /// <param name="subscription">The subscription.</param>
        public void RemoveSubscription(GateIOVendor.API.GateIOSubscriptionType subscription)
        {
            this.subscriptions.Remove(subscription);
        }

        /// <summary>
        /// Determines whether the specified subscription has been added.
        /// </summary>
        /// <param name="subscription">The subscription.</param>
        /// <returns>
        ///   <c>true</c> if the specified subscription has been added; otherwise, <c>false</c>.
        /// </returns>
        public bool ContainsSubscription(GateIOVendor.API.GateIOSubscriptionType subscription)
        {
            return this.subscriptions.Contains(subscription);
        }

        /// <summary>
        /// Updates the ticker. This method use only in case when gateio stream provide real-time ticker updates, because in update can be only updated values with have changes.
        /// </summary>
        /// <param name="update">The ticker update.</param>
        /// <returns>
        ///   <c>true</c> if an update to ticker was made; otherwise, <c>false</c>.
        /// </returns>
        public bool UpdateTicker(GateIOSpotTicker update)
        {
            // A null update is ignored and reports no change.
            if (update == null)
                return false;

            bool result = false;

            // The first update becomes the stored ticker by reference; later updates mutate that
            // same object in place.
            if (this.Ticker == null)
            {
                this.Ticker = update;
                return true;
            }

            // The time is always copied but never counts as a change, so a time-only update
            // returns false.
            this.Ticker.TimeInSeconds = update.TimeInSeconds;

            if (this.Ticker.Last != update.Last)
            {
                this.Ticker.Last = update.Last;
                result = true;
            }
            if (this.Ticker.LowestAsk != update.LowestAsk)
            {
                this.Ticker.LowestAsk = update.LowestAsk;
                result = true;
            }
            if (this.Ticker.HighestBid != update.HighestBid)
            {
                this.Ticker.HighestBid = update.HighestBid;
                result = true;
            }
            if (this.Ticker.ChangePercentage != update.ChangePercentage)
            {
                this.Ticker.ChangePercentage = update.ChangePercentage;
                result = true;
            }
            if (this.Ticker.BaseVolume != update.BaseVolume)
            {
                this.Ticker.BaseVolume = update.BaseVolume;
                result = true;
            }
            if (this.Ticker.QuoteVolume != update.QuoteVolume)
            {
                this.Ticker.QuoteVolume = update.QuoteVolume;
                result = true;
            }
            if (this.Ticker.High24h != update.High24h)
            {
                this.Ticker.High24h = update.High24h;
                result = true;
            }
            if (this.Ticker.Low_24h != update.Low_24h)
            {
                this.Ticker.Low_24h = update.Low_24h;
                result = true;
            }
            // The cast relies on GateIOSpotTicker deriving from GateIOTickerItem; the funding
            // fields are merged after the price fields, and the result is true if either step
            // changed something.
            return (this.UpdateTicker((GateIOTickerItem)update) || result);
        }

        /// <summary>
        /// Updates the ticker.
        /// </summary>
        /// <param name="item">The ticker.</param>
        /// <returns>
        ///   <c>true</c> if an update to ticker was made; otherwise, <c>false</c>.
        /// </returns>
        public bool UpdateTicker(GateIOTickerItem item)
        {
            bool result = false;

            // With no ticker yet, an empty one is created carrying only the instrument id, so
            // funding fields have somewhere to land.
            if (this.Ticker == null)
            {
                this.Ticker = new GateIOSpotTicker();
                this.Ticker.InstrumentId = item.SymbolId;
            }

            // Invalid items still create the ticker above but change no fields.
            if (item.IsValid)
            {
                // A null funding value means the field was not sent, so the stored value is kept
                // rather than cleared.
                if (item.FundingRate != null)
                {
                    if (this.Ticker.FundingRate != item.FundingRate)
                    {
                        this.Ticker.FundingRate = item.FundingRate;
                        result = true;
                    }
                }

                if (item.FundingTime != null)
                {
                    if (this.Ticker.FundingTime != item.FundingTime)
                    {
                        this.Ticker.FundingTime = item.FundingTime;
                        result = true;
                    }
                }
            }

            return result;
        }
    }
}

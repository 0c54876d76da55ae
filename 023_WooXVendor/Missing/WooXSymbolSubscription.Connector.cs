namespace WooXVendor
{
    /// <summary>The members the market connector calls on a symbol's subscription, over the subscription's own ones.</summary>
    internal partial class WooXSymbolSubscription
    {
        internal void Subscribe(string streamName, string topic, bool inner) => this.AddSubscription(streamName, topic, inner);

        internal void Unsubscribe(string streamName, bool inner) => this.RemoveSubscription(streamName, inner);

        /// <summary>Whether the stream is held on the given side (inner or main).</summary>
        internal bool IsConnected(string streamName, bool isInner)
            => isInner ? this.innerSubscriptions.ContainsKey(streamName) : this.mainSubscriptions.ContainsKey(streamName);

        /// <summary>The topic a stream name of this symbol was subscribed for.</summary>
        internal bool TryParseTopicType(string streamName, out string topicType) => this.TryGetSubscription(streamName, out topicType);

        internal bool TryUpdate(Models.WooXQuote quote) => this.Update(quote);

        internal bool TryUpdate(Models.WooXTicker ticker) => this.Update(ticker);

        internal bool TryUpdate(Models.WooXPriceUpdate mark) => this.Update(mark);

        internal bool TryUpdate(Models.WooXOpenInterest openInterest) => this.Update(openInterest);

        internal bool TryUpdate(Models.WooXFundingRate fundingRate) => this.Update(fundingRate);
    }
}

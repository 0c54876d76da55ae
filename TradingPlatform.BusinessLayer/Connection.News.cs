using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer
{
    /// <summary>The connection's news: its vendor's feed settings, requested headlines, the text of one, and live
    /// headlines told to each subscriber (the vendor pushes them under the subscription's id).</summary>
    public partial class Connection
    {
        private readonly Dictionary<Action<NewsArticle>, string> newsSubscriptions = new();

        public IEnumerable<SettingItem> NewsFeedSettings => this.Vendor?.GetNewsProviderSettings(CancellationToken.None) ?? Enumerable.Empty<SettingItem>();

        public IEnumerable<NewsArticle> GetNews(GetNewsRequestParameters parameters)
            => (this.Vendor?.GetNews(parameters) ?? Enumerable.Empty<MessageNewsHeadline>()).Select(m => new NewsArticle(m, this)).ToList();

        public string GetNewsArticleContent(GetNewsArticleContentRequestParameters parameters) => this.Vendor?.GetNewsArticleContent(parameters);

        public void SubscribeNewsUpdates(SubscribeNewsRequestParameters parameters, Action<NewsArticle> callback)
        {
            parameters.SubscribeId ??= Guid.NewGuid().ToString("N");
            lock (this.newsSubscriptions)
                this.newsSubscriptions[callback] = parameters.SubscribeId;
            this.Vendor?.SubscribeNewsUpdates(parameters);
        }

        /// <summary>Ends the callback's subscription (the parameters take its id).</summary>
        public void UnsubscribeNewsUpdates(SubscribeNewsRequestParameters parameters, Action<NewsArticle> callback)
        {
            string id;
            lock (this.newsSubscriptions)
            {
                if (!this.newsSubscriptions.Remove(callback, out id))
                    return;
            }
            parameters.SubscribeId = id;
            this.Vendor?.UnsubscribeNewsUpdates(parameters);
        }

        private void OnMessageNews(MessageNewsHeadline message)
        {
            Action<NewsArticle>[] callbacks;
            lock (this.newsSubscriptions)
                callbacks = this.newsSubscriptions.Where(s => string.IsNullOrEmpty(message.SubscribeId) || s.Value == message.SubscribeId).Select(s => s.Key).ToArray();
            var article = new NewsArticle(message, this);
            foreach (var callback in callbacks)
                callback(article);
        }
    }
}

/*
 * Provides news through the service. The provider settings list the topic sources, and GetNews and
 * GetNewsArticleContent are request-and-wait calls. SubscribeNewsUpdates and
 * UnsubscribeNewsUpdates maintain newsSubscriptions, which OnMessage uses to route streamed
 * headlines. Source and symbol filters for all of them are read from the same settings by
 * GetNewsParametersParcer.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using IQFeedVendor.IQFeedApi;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace IQFeedVendor
{
    public sealed partial class IQFeedVendor
    {
        public override IEnumerable<SettingItem> GetNewsProviderSettings(CancellationToken cancellationToken)
        {
            var waiter = new ResponseWaiter<List<NewsTypesMessage>>(Interlocked.Increment(ref requestCount)) { Response = new List<NewsTypesMessage>() };
            responseWaiters[waiter.RequestId] = waiter;

            parcer.Submit(new TopicsScreenMessage { RequestId = waiter.RequestId });

            // A failed wait falls back to the base class settings rather than an empty list.
            if (!waiter.WaitForResponse(TimeSpan.FromSeconds(30), cancellationToken))
                return base.GetNewsProviderSettings(cancellationToken);

            if (waiter.Response == null)
                return base.GetNewsProviderSettings(cancellationToken);

            var result = new List<SettingItem>();

            // Only topics of the 'UserControl' group become settings. Each is a checkbox, on by
            // default, named by the topic's news code and labelled with its name, and a symbols
            // list follows them.
            var filteredResponse = waiter.Response.Where(condition => condition.GroupType == "UserControl");
            result.AddRange(filteredResponse.Select(filter => new SettingItemBoolean(filter.News, true) { Text = filter.Name }));
            result.Add(new SettingItemSymbolsList(SETTING_ITEM_SYMBOLS_LIST, new List<SettingItem>()));

            return result;
        }

        public override IEnumerable<MessageNewsHeadline> GetNews(GetNewsRequestParameters requestParameters)
        {
            var headlines = new List<MessageNewsHeadline>();

            GetNewsParametersParcer(requestParameters, out var sources, out var symbols);
            var waiter = new ResponseWaiter<List<NewsListMessage>> (Interlocked.Increment(ref requestCount)) { Response = new List<NewsListMessage>() };
            responseWaiters[waiter.RequestId] = waiter;

            // At most 300 headlines are requested, and headlines outside From to To, both ends
            // inclusive, are dropped below.
            parcer.Submit(new NewsMessage
            {
                RequestId = waiter.RequestId,
                From = requestParameters.From,
                To = requestParameters.To,
                Symbols = symbols,
                Sources = sources,
                Limit = 300
            });

            if (!waiter.WaitForResponse(TimeSpan.FromSeconds(30), requestParameters.CancellationToken))
                return base.GetNews(requestParameters);

            foreach (var response in waiter.Response)
            {
                var timeStamp = response.timestamp.Value;
                if (requestParameters.From > timeStamp || requestParameters.To < timeStamp)
                    continue;

                var headline = new MessageNewsHeadline
                {
                    Id = response.ArticleId,
                    Category = response.Type,
                    Title = response.Story,
                    CreationDate = timeStamp,
                    SymbolsIds = response.symbols.Split(new string[] { "|" }, StringSplitOptions.RemoveEmptyEntries)
                };

                headlines.Add(headline);
            }

            return headlines;
        }

        public override string GetNewsArticleContent(GetNewsArticleContentRequestParameters requestParameters)
        {
            var waiter = new ResponseWaiter<List<NewsArticleMessage>>(Interlocked.Increment(ref requestCount)) { Response = new List<NewsArticleMessage>() };
            responseWaiters[waiter.RequestId] = waiter;

            parcer.Submit(new NewsArticleRequestMessage
            {
                   RequestId = waiter.RequestId,
                   Id = requestParameters.ArticleId
            });

            if (!waiter.WaitForResponse(TimeSpan.FromSeconds(15), requestParameters.CancellationToken))
                return null;

            if (waiter.Response == null)
                return null;

            // Story parts are joined with a blank line between them and paragraph tags are
            // removed; other markup is kept.
            return string.Join("\n\n", waiter.Response.Select(t => t.Story)).Replace("<p>", string.Empty).Replace("</p>", string.Empty);
        }

        public override void SubscribeNewsUpdates(SubscribeNewsRequestParameters parameters)
        {
            GetNewsParametersParcer(parameters, out var sources, out var symbols);

            // The count is taken before adding, so only the first subscription starts the stream;
            // replacing an existing id does not restart it.
            var count = newsSubscriptions.Count;
            newsSubscriptions[parameters.SubscribeId] = new NewsSubscription(parameters.SubscribeId, symbols, sources);
            
            if (count == 0) 
                parcer.Submit(new NewsStartMessage());
        }

        public override void UnsubscribeNewsUpdates(SubscribeNewsRequestParameters parameters)
        {
            newsSubscriptions.TryRemove(parameters.SubscribeId, out _);
            
            // The stream stops once no subscriptions remain.
            if (newsSubscriptions.IsEmpty)
                parcer.Submit(new NewsStopMessage());
        }

        /// <summary>
        /// Every checked boolean setting counts as a source, by its name. Symbols are the distinct
        /// ids of the chosen symbols without nulls, or null when the symbols list setting is
        /// absent.
        /// </summary>
        private static void GetNewsParametersParcer(NewsRequestParametersBase requestParameters, out List<string> sources, out string[] symbols)
        {
            sources = new List<string>();

            foreach (var newsSettingItem in requestParameters.AdditionalParameters)
            {
                if (newsSettingItem is SettingItemBoolean { Value: true })
                    sources.Add(newsSettingItem.Name);
            }

            symbols = (requestParameters.AdditionalParameters.GetItemByPath(SETTING_ITEM_SYMBOLS_LIST)
                           ?.Value as IList<SettingItem>)?.Select(t => (t.Value as Symbol)?.Id).Distinct()
                       .Where(t => t != null)
                       .ToArray();
        }
    }
}

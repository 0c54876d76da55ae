// Missing from the part: one order-book subscription per base symbol and order source, shared by the subscribers of
// that symbol's exchanges (written from DxFeedClient, its only caller). It opens an incremental order-snapshot
// subscription through the given factory, feeds each order to the reconstructor of the subscriber whose exchange code
// it carries, and raises the reconstructed snapshot and the later single updates.
using com.dxfeed.api;
using com.dxfeed.api.events;

namespace DxFeedVendor.API
{
    internal class DxFeedOrderBookSubscription : IDxIncOrderSnapshotListener, IDisposable
    {
        private readonly IDxSubscription subscription;
        private readonly List<DxFeedSubscriber> subscribers = new();

        public event OnOrderBookSnapshotHandler OnSnapshot;
        public event OnOrderBookUpdateHandler OnUpdate;

        public DxFeedOrderBookSubscription(Func<IDxIncOrderSnapshotListener, IDxSubscription> createSubscription, string baseSymbol, OrderSource source)
        {
            subscription = createSubscription(this);
            subscription.SetSource(source);
            subscription.AddSymbol(baseSymbol);
        }

        public bool HasSubscribers
        {
            get { lock (subscribers) return subscribers.Count > 0; }
        }

        public void AddSubscriber(DxFeedSubscriber subscriber)
        {
            lock (subscribers)
            {
                if (subscribers.Contains(subscriber))
                    return;
                subscribers.Add(subscriber);
            }
            subscriber.OrderBookReconstructor.OrderBookReconstructed += Reconstructed;
            subscriber.OrderBookReconstructor.OrderChanged += Changed;
        }

        public void RemoveSubscriber(DxFeedSubscriber subscriber)
        {
            lock (subscribers)
                if (!subscribers.Remove(subscriber))
                    return;
            subscriber.OrderBookReconstructor.OrderBookReconstructed -= Reconstructed;
            subscriber.OrderBookReconstructor.OrderChanged -= Changed;
            subscriber.OrderBookReconstructor.Initialize();
        }

        public void OnOrderSnapshot<TB, TE>(TB buf, bool newSnapshot) where TB : IDxEventBuf<TE> where TE : IDxOrder
        {
            DxFeedSubscriber[] current;
            lock (subscribers)
                current = subscribers.ToArray();
            foreach (var order in buf)
                foreach (var subscriber in current)
                    if (subscriber.Symbol.ExchangeCode == order.ExchangeCode || subscriber.Symbol.ExchangeCode == default)
                        subscriber.OrderBookReconstructor.OnOrder(order);
        }

        private void Reconstructed(string symbol, IEnumerable<IDxOrder> asks, IEnumerable<IDxOrder> bids) => OnSnapshot?.Invoke(symbol, asks, bids);

        private void Changed(string symbol, IDxOrder order, bool removeAsk, bool removeBid, bool removeOnly) => OnUpdate?.Invoke(symbol, order, removeAsk, removeBid, removeOnly);

        public void Dispose()
        {
            subscription.Clear();
            subscription.Dispose();
        }
    }
}

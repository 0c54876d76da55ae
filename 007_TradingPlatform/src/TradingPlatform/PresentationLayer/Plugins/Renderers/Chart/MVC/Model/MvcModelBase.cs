/*
 * Tells subscribers when a model item changes: derived models call OnModelItemChanged, which
 * invokes the ModelItemChanged delegate through the InvokeSafely helper. Handlers are added and
 * removed with a lock-free compare-and-swap loop, so several threads can subscribe at once.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Model
{
    using System;
    using System.Threading;
    using TradingPlatform.BusinessLayer;

    public class MvcModelBase<T> : IMvcModel<T>
    {
        private MvcModelItemChangedHandler<T> _modelItemChanged;
        protected void OnModelItemChanged(MvcModelItemBase<T> modelItemBase)
        {
            _modelItemChanged.InvokeSafely(modelItemBase);
        }

        public event MvcModelItemChangedHandler<T> ModelItemChanged
        {
            add
            {
                MvcModelItemChangedHandler<T> previousHandler;
                MvcModelItemChangedHandler<T> currentHandler = _modelItemChanged;
                MvcModelItemChangedHandler<T> newHandler;
                // Delegates are immutable, so each pass builds a new delegate from a snapshot and
                // swaps it in only if the field still holds that snapshot. If another thread
                // changed the field first, CompareExchange returns the newer value and the loop
                // retries with it.
                do
                {
                    previousHandler = currentHandler;
                    newHandler      = (MvcModelItemChangedHandler<T>)Delegate.Combine(previousHandler, value);
                    currentHandler  = Interlocked.CompareExchange(ref _modelItemChanged, newHandler, previousHandler);
                } while (!ReferenceEquals(currentHandler, previousHandler));
            }
            remove
            {
                MvcModelItemChangedHandler<T> previousHandler;
                MvcModelItemChangedHandler<T> currentHandler = _modelItemChanged;
                MvcModelItemChangedHandler<T> newHandler;
                do
                {
                    previousHandler = currentHandler;
                    // Removing a handler that was never added leaves the delegate unchanged, so
                    // the swap succeeds and nothing changes.
                    newHandler      = (MvcModelItemChangedHandler<T>)Delegate.Remove(previousHandler, value);
                    currentHandler  = Interlocked.CompareExchange(ref _modelItemChanged, newHandler, previousHandler);
                } while (!ReferenceEquals(currentHandler, previousHandler));
            }
        }

        public virtual void Dispose()
        {
        }
    }
}

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Model
{
    /// <summary>
    /// Item carried by change notifications; outside code can read ItemType, but only derived items
    /// can set it.
    /// </summary>
    public class MvcModelItemBase<T> : IMvcModelItem<T>
    {
        private T _itemType;

        public T ItemType
        {
            get { return _itemType; }
            protected set { _itemType = value; }
        }
    }
}

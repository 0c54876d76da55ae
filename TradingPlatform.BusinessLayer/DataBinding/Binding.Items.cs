using System.Collections;
using System.Collections.Specialized;
using System.ComponentModel;

namespace TradingPlatform.BusinessLayer.DataBinding;

/// <summary>
/// A binding of a list: where the source property holds an observable collection, its added items reach the target's
/// list through the items factory (at the same index) and its removed items leave it (the remove callback gets each).
/// </summary>
public partial class Binding
{
    private Func<object, object> itemsFactory;
    private Action<object> removeItemCallback;
    private INotifyCollectionChanged observedItems;

    public Binding WithItemsFactory(Func<object, object> itemsFactory)
    {
        bool first = this.itemsFactory == null;
        this.itemsFactory = itemsFactory;
        if (first)
        {
            if (this.source is INotifyPropertyChanged sourceNotifier)
                sourceNotifier.PropertyChanged += this.ItemsSource_PropertyChanged;
            this.ObserveItems();
        }
        return this;
    }

    public Binding WithRemoveItemCallback(Action<object> removeItemCallback)
    {
        this.removeItemCallback = removeItemCallback;
        return this;
    }

    private void ItemsSource_PropertyChanged(object sender, PropertyChangedEventArgs e)
    {
        if (this.disposed)
        {
            ((INotifyPropertyChanged)sender).PropertyChanged -= this.ItemsSource_PropertyChanged;
            this.ObserveItems();
            return;
        }
        if (this.sourceProperty != null && BindableProperty.Matches(this.sourceProperty, e.PropertyName))
            this.ObserveItems();
    }

    private void ObserveItems()
    {
        var items = this.disposed || this.sourceProperty == null || !this.sourceProperty.CanRead
            ? null
            : this.sourceProperty.GetValue(this.source) as INotifyCollectionChanged;
        if (ReferenceEquals(items, this.observedItems))
            return;
        if (this.observedItems != null)
            this.observedItems.CollectionChanged -= this.Items_CollectionChanged;
        this.observedItems = items;
        if (items != null)
            items.CollectionChanged += this.Items_CollectionChanged;
    }

    private void Items_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
    {
        if (!this.IsActive || this.targetProperty.GetValue(this.target) is not IList list)
            return;

        if (e.Action is NotifyCollectionChangedAction.Remove or NotifyCollectionChangedAction.Replace or NotifyCollectionChangedAction.Move && e.OldItems != null)
        {
            for (int i = e.OldItems.Count - 1; i >= 0; i--)
            {
                int index = e.OldStartingIndex >= 0 ? e.OldStartingIndex + i : -1;
                if (index < 0 || index >= list.Count)
                    continue;
                var removed = list[index];
                list.RemoveAt(index);
                if (e.Action != NotifyCollectionChangedAction.Move)
                    this.removeItemCallback?.Invoke(removed);
                else if (e.NewStartingIndex >= 0)
                    list.Insert(Math.Min(e.NewStartingIndex, list.Count), removed);
            }
        }

        if (e.Action is NotifyCollectionChangedAction.Add or NotifyCollectionChangedAction.Replace && e.NewItems != null)
        {
            int index = e.NewStartingIndex;
            foreach (var item in e.NewItems)
            {
                var created = this.itemsFactory(item);
                if (index >= 0 && index <= list.Count)
                    list.Insert(index++, created);
                else
                    list.Add(created);
            }
        }

        if (e.Action == NotifyCollectionChangedAction.Reset)
        {
            if (this.clearItemsCallback != null)
                this.clearItemsCallback();
            else
                foreach (var removed in list.Cast<object>().ToList())
                    this.removeItemCallback?.Invoke(removed);
            list.Clear();
            foreach (var item in (IEnumerable)sender)
                list.Add(this.itemsFactory(item));
        }
    }
}

using System.Collections.Specialized;

namespace TradingPlatform.BusinessLayer.DataBinding;

public partial class Binding
{
    private INotifyCollectionChanged observedValue;

    /// <summary>
    /// A source value that is an observable collection goes to the target again each time the collection changes: a
    /// target that keeps a copy of it (046's sessions manager view copies its assignments and compares them) sees the
    /// change; a target holding the same collection is left as it is. Lists bound through an items factory are
    /// followed item by item instead (Binding.Items).
    /// </summary>
    private void ObserveValue()
    {
        var value = this.disposed || this.itemsFactory != null ? null : this.sourceProperty.GetValue(this.source) as INotifyCollectionChanged;
        if (ReferenceEquals(value, this.observedValue))
            return;
        if (this.observedValue != null)
            this.observedValue.CollectionChanged -= this.Value_CollectionChanged;
        this.observedValue = value;
        if (value != null)
            value.CollectionChanged += this.Value_CollectionChanged;
    }

    private void Value_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
    {
        if (this.disposed)
        {
            ((INotifyCollectionChanged)sender).CollectionChanged -= this.Value_CollectionChanged;
            return;
        }
        this.UpdateTarget();
    }
}

using System.ComponentModel;

namespace TradingPlatform.BusinessLayer.DataBinding;

/// <summary>An object whose properties can be bound: it tells of each property change by name.</summary>
public interface IBindableEntity : INotifyPropertyChanged
{
}

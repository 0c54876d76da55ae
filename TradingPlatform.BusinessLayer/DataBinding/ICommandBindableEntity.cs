using System.Windows.Input;

namespace TradingPlatform.BusinessLayer.DataBinding;

/// <summary>A bindable object that runs a bound command (a button, a menu item).</summary>
public interface ICommandBindableEntity : IBindableEntity
{
    ICommand Command { get; set; }
}

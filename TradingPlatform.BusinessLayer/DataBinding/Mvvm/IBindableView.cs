namespace TradingPlatform.BusinessLayer.DataBinding.Mvvm;

/// <summary>A view bound to a context object (BindableView): the order entry views are handed around under it.</summary>
public interface IBindableView : IBindableEntity
{
    object BindingContext { get; set; }
}

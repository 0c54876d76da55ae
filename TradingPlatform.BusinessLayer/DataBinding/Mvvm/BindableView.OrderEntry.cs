namespace TradingPlatform.BusinessLayer.DataBinding.Mvvm;

public abstract partial class BindableView : IBindableView
{
}

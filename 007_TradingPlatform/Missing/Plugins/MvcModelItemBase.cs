namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Model;

/// <summary>An item of an MVC model whose change its listeners are told of, keyed by the model's data type.</summary>
public abstract class MvcModelItemBase<T>
{
}

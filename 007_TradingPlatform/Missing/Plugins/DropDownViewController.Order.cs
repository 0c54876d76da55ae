namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;

public partial class DropDownViewController
{
    /// <summary>A drop-down placed at that position among its row's controls (its CSS flex order).</summary>
    public DropDownViewController(IHtmlBindable bindedObject, string elementId, int order)
        : this(bindedObject, elementId)
    {
        this.Order = order;
        this.BindedObject.UpdateHtml(elementId, HtmlAction.AddStyle, $"order: {order}");
    }

    /// <summary>The drop-down's position among its row's controls.</summary>
    public int Order { get; }
}

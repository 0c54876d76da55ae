namespace TradingPlatform.PresentationLayer.Renderers.Toolbar;

/// <summary>
/// The group-panel tab's value text (the quote delay, e.g. "250ms"): a label showing its Text.
/// </summary>
public class ToolBarRendererStringValueItem : ToolBarRendererLabelItem
{
}

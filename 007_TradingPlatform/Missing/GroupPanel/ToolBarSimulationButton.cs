namespace TradingPlatform.PresentationLayer.Renderers.Toolbar;

/// <summary>
/// The group-panel tab's simulation indicator (ToolBarRendererGroupPanelItem): a label showing its Text, drawn only when
/// the tab's connection is simulated (the tab sets Visible).
/// </summary>
public class ToolBarSimulationButton : ToolBarRendererLabelItem
{
}

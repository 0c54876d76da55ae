// Forward curve / account performance (h/fwd): the two child items of the group-panel tab (ToolBarRendererGroupPanelItem)
// that no file holds: the simulation mark and the delay value. Written from that caller: text labels it measures,
// places and draws (the group-panel toolbar area may hold fuller ones; the lead keeps one).
namespace TradingPlatform.PresentationLayer.Renderers.Toolbar;

/// <summary>The tab's simulation mark: a label showing its text (e.g. the simulated connection's name).</summary>
public class ToolBarSimulationButton : ToolBarRendererLabelItem
{
}

/// <summary>The tab's value label (the connection delay, "N ms").</summary>
public class ToolBarRendererStringValueItem : ToolBarRendererLabelItem
{
}

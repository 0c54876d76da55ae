namespace TradingPlatform.PresentationLayer.Renderers.Toolbar;

/// <summary>The caption's "simulated trading" mark.</summary>
public class ToolbarCaptionRendererSimulatedTradingItem : ToolBarRendererLabelItem
{ }

/// <summary>The caption's "keyboard trading" mark.</summary>
public class ToolbarCaptionRendererKeyboardTradingItem : ToolBarRendererLabelItem
{ }

/// <summary>The caption's delay of the data shown (its text is the delay).</summary>
public class ToolbarCaptionRendererDelayItem : ToolBarRendererLabelItem
{ }

/// <summary>The caption's mark of data from the Welteno feed.</summary>
public class ToolbarCaptionRendererWeltenoItem : ToolBarRendererLabelItem
{ }

/// <summary>The caption's mark of data from the dxFeed feed.</summary>
public class ToolbarCaptionRendererDxFeedItem : ToolBarRendererLabelItem
{ }

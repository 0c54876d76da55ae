/*
 * Kinds of symbol item on the toolbar; General is 0 and so the default.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    public enum ToolBarRendererSymbolItemType { General, Options, Futures,
    CurrentInstrument,
    Search,
 }
}

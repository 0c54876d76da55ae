namespace TradingPlatform.PresentationLayer.Renderers.GDI.Tree
{
    /// <summary>
    /// Handler for tree node mouse events, given the sender and a TreeNodeMouseEventArgs.
    /// </summary>
    public delegate void TreeNodeMouseHandler(object sender, TreeNodeMouseEventArgs ev);
}

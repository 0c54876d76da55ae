namespace TradingPlatform.PresentationLayer.Renderers.GDI.Tree
{
    /// <summary>
    /// Handler called with a tree node and its new text when the node is renamed.
    /// </summary>
    public delegate void TreeRenameNodeHandler(TreeNode node, string newtext);
}

using TradingPlatform.BusinessLayer.Native;

namespace TradingPlatform.PresentationLayer.Renderers.GDI.Tree;

/// <summary>A mouse action on a tree node: the node and the mouse event that hit it (no button, no point when raised
/// by the tree itself, e.g. on collapse or check changes).</summary>
public class TreeNodeMouseEventArgs : NativeMouseEventArgs
{
    public TreeNode Node { get; }

    public TreeNodeMouseEventArgs(TreeNode node)
        : this(node, NativeMouseButtons.None, 0, 0, 0, 0)
    { }

    public TreeNodeMouseEventArgs(TreeNode node, NativeMouseButtons button, int clicks, int delta, int x, int y)
        : base(button, clicks, x, y, delta)
    {
        this.Node = node;
    }
}

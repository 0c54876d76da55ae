/*
 * Anything that holds a collection of tree nodes.
 */
namespace TradingPlatform.PresentationLayer.Renderers.GDI.Tree
{
    public interface IHaveNodes
    {
        NodesCollection<TreeNode> Nodes { get; }
    }
}

using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.GDI.Tree;

/// <summary>The layout and drawing state AbstractTree keeps on each node (absent from TreeTypes.cs). Level, the text
/// brush, the visible-children flag and the node rectangle are the node's own fields level, brush, haschilds, rect.</summary>
public partial class TreeNode
{
    /// <summary>The row of the node as last laid out (empty when not shown); the tree sets its members in place.</summary>
    public ref Rectangle NodeRectangle => ref this.rect;

    public Rectangle CollapserRectangle;
    public Rectangle CheckBoxRectangle;
    public Rectangle ImageRectangle;

    /// <summary>Depth of the node in the shown list (the tree's StartNodeLevel for top nodes).</summary>
    public int Level { get => this.level; set => this.level = value; }

    /// <summary>Set by the tree while flattening: one of the children is visible.</summary>
    public bool HasVisibleChildren { get => this.haschilds; set => this.haschilds = value; }

    /// <summary>Brush of the text when not selected (the tree's default when null).</summary>
    public SolidBrush TextBrush { get => this.brush; set => this.brush = value; }

    /// <summary>No collapser and no level indent for this node.</summary>
    public bool HideCollapser;

    /// <summary>Show the collapser although no child is visible (e.g. children loaded on expand).</summary>
    public bool ForceCollapser;

    public NodesCollection<TreeNode> ChildNodes => this.Nodes;

    /// <summary>Number of instruments (leaf nodes) under this node, shown when DrawInstrumentsCount is set.</summary>
    public int InstrumentsCount
    {
        get
        {
            var count = 0;
            foreach (var child in this.Nodes)
                count += child.HasChildNodes ? child.InstrumentsCount : 1;
            return count;
        }
    }
}

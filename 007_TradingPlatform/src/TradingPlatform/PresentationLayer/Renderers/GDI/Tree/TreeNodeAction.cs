namespace TradingPlatform.PresentationLayer.Renderers.GDI.Tree;

/// <summary>
/// Pairs a node with a flag that says whether the action should ask for confirmation.
/// </summary>
public class TreeNodeAction
{
	public TreeNode node;
	public bool askConfirm;

	public TreeNodeAction(TreeNode node, bool askConfirm)
	{
		this.node = node;
		this.askConfirm = askConfirm;
	}

	/// <summary>
	/// Confirmation is requested by default.
	/// </summary>
	public TreeNodeAction(TreeNode node) : this(node, true) { }
}

/*
 * Context menu manager: initialize, show the menu, and toggle the double-click action.
 */
namespace OrdersPanel.Common;

public interface IContextMenuManager
{
    bool IsAllowDoubleClickAction { get; set; }
    void Initialize();

    void OnShowContextMenu();
}

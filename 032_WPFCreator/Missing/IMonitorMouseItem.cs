// Missing from the repository: an item told of each mouse press anywhere on the desktop (WPFPopupWindow closes
// when the press is outside it).
namespace WPFCreator;

internal interface IMonitorMouseItem
{
    void MouseAction(int x, int y);
}

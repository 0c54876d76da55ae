/*
 * The four screen corners where a popup can be placed.
 */
namespace NotificationCenterPlugin.Model;

internal enum PopupPosition
{
    TopLeft,
    TopRight,
    BottomLeft,
    BottomRight
}

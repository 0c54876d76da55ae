// Missing from the repository: what a window snaps to (StickingSourceWindow, StickingSourceScreen), read by
// WPFWindowSticking through its Rectangle.
namespace WPFChromiumCreator;

internal interface IStickingSource
{
    System.Drawing.Rectangle Rectangle { get; }
}

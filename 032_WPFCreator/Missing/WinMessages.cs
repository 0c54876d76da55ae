// Missing from the repository: the window message numbers WPFPopupWindow's hook uses.
namespace WPFCreator;

internal static class WinMessages
{
    public const int WM_MOUSEACTIVATE = 0x0021;
    public const int MA_NOACTIVATE = 3;
}

// Missing from the repository: the window message numbers MitanoWPFWindowCaption's hook and WPFWindowSticking use
// (the non-client mouse messages and the WM_SIZING edges).
namespace WPFChromiumCreator;

internal static class WindowMessages
{
    public const int WM_NCMOUSEMOVE = 0x00A0;
    public const int WM_NCLBUTTONDOWN = 0x00A1;
    public const int WM_NCLBUTTONDBLCLK = 0x00A3;
    public const int WM_NCMOUSELEAVE = 0x02A2;
}

/// <summary>The edge being dragged in WM_SIZING's wParam.</summary>
internal static class Orientation
{
    public const int WMSZ_LEFT = 1;
    public const int WMSZ_RIGHT = 2;
    public const int WMSZ_TOP = 3;
    public const int WMSZ_TOPLEFT = 4;
    public const int WMSZ_TOPRIGHT = 5;
    public const int WMSZ_BOTTOM = 6;
    public const int WMSZ_BOTTOMLEFT = 7;
    public const int WMSZ_BOTTOMRIGHT = 8;
}

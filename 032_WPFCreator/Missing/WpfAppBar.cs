// Missing from the repository: docking a window as a desktop toolbar (SetPluginAsTaskBar), written from its caller
// over the shell's application-bar messages (shell32 SHAppBarMessage): ABEdge.Top registers the window as an app bar
// across the top of its monitor, so other windows keep out of that band; ABEdge.None removes it.
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Interop;

namespace WPFCreator.WpfAppBar;

internal enum ABEdge
{
    Left = 0,
    Top = 1,
    Right = 2,
    Bottom = 3,
    None = 4,
}

internal static class AppBarFunctions
{
    private const int ABM_NEW = 0;
    private const int ABM_REMOVE = 1;
    private const int ABM_QUERYPOS = 2;
    private const int ABM_SETPOS = 3;

    [StructLayout(LayoutKind.Sequential)]
    private struct APPBARDATA
    {
        public int cbSize;
        public IntPtr hWnd;
        public int uCallbackMessage;
        public int uEdge;
        public WinAPI.RECT rc;
        public IntPtr lParam;
    }

    [DllImport("shell32.dll")]
    private static extern UIntPtr SHAppBarMessage(int dwMessage, ref APPBARDATA pData);

    [DllImport("user32.dll", CharSet = CharSet.Unicode)]
    private static extern int RegisterWindowMessage(string msg);

    private static readonly HashSet<IntPtr> registered = new();

    public static void SetAppBar(Window window, ABEdge edge, FrameworkElement childElement = null, bool topMost = true)
    {
        var hwnd = new WindowInteropHelper(window).Handle;
        var data = new APPBARDATA { cbSize = Marshal.SizeOf<APPBARDATA>(), hWnd = hwnd };

        if (edge == ABEdge.None)
        {
            if (registered.Remove(hwnd))
                SHAppBarMessage(ABM_REMOVE, ref data);
            window.Topmost = false;
            return;
        }

        if (registered.Add(hwnd))
        {
            data.uCallbackMessage = RegisterWindowMessage("AppBarMessage");
            SHAppBarMessage(ABM_NEW, ref data);
        }

        // The band is the window's current height (or width) along the edge of its monitor.
        var screen = WPFScreen.Instance.AllScreens.FirstOrDefault(s => s.Bounds.Contains((int)window.Left, (int)window.Top))
            ?? WPFScreen.Instance.AllScreens.First();
        var b = screen.Bounds;
        int height = (int)(childElement?.ActualHeight ?? window.ActualHeight);
        int width = (int)(childElement?.ActualWidth ?? window.ActualWidth);

        data.uEdge = (int)edge;
        data.rc = edge switch
        {
            ABEdge.Top => new WinAPI.RECT(b.Left, b.Top, b.Right, b.Top + height),
            ABEdge.Bottom => new WinAPI.RECT(b.Left, b.Bottom - height, b.Right, b.Bottom),
            ABEdge.Left => new WinAPI.RECT(b.Left, b.Top, b.Left + width, b.Bottom),
            _ => new WinAPI.RECT(b.Right - width, b.Top, b.Right, b.Bottom),
        };
        SHAppBarMessage(ABM_QUERYPOS, ref data);
        SHAppBarMessage(ABM_SETPOS, ref data);

        window.Topmost = topMost;
        window.Left = data.rc.left;
        window.Top = data.rc.top;
        window.Width = data.rc.right - data.rc.left;
        window.Height = data.rc.bottom - data.rc.top;
    }
}

// Missing from the repository: the display monitors WPFScreen lists, written from its callers: each monitor's
// bounds and working area in screen pixels and whether it is the primary one, read through user32's
// EnumDisplayMonitors and GetMonitorInfo.
using System.Runtime.InteropServices;
using System.Windows;

namespace WPFCreator;

internal sealed class Monitor
{
    private const int MONITORINFOF_PRIMARY = 1;

    private delegate bool MonitorEnumProc(IntPtr hMonitor, IntPtr hdcMonitor, IntPtr lprcMonitor, IntPtr dwData);

    [DllImport("user32.dll")]
    [return: MarshalAs(UnmanagedType.Bool)]
    private static extern bool EnumDisplayMonitors(IntPtr hdc, IntPtr lprcClip, MonitorEnumProc lpfnEnum, IntPtr dwData);

    public Rect Bounds { get; private set; }
    public Rect WorkingArea { get; private set; }
    public bool IsPrimary { get; private set; }

    public static IEnumerable<Monitor> AllMonitors
    {
        get
        {
            var result = new List<Monitor>();
            EnumDisplayMonitors(IntPtr.Zero, IntPtr.Zero, (hMonitor, hdc, rect, data) =>
            {
                var info = new WinAPI.MONITORINFO();
                if (WinAPI.WinAPI.GetMonitorInfo(hMonitor, info))
                    result.Add(new Monitor
                    {
                        Bounds = ToRect(info.rcMonitor),
                        WorkingArea = ToRect(info.rcWork),
                        IsPrimary = (info.dwFlags & MONITORINFOF_PRIMARY) != 0,
                    });
                return true;
            }, IntPtr.Zero);
            return result;
        }
    }

    private static Rect ToRect(WinAPI.RECT r) => new(r.left, r.top, r.right - r.left, r.bottom - r.top);
}

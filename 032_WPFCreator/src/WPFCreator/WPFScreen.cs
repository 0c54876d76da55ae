/*
 * Presents the system's monitors as platform NativeScreen values, converting each monitor's bounds
 * and working area from a WPF Rect to an integer Rectangle on every read, through one lazily
 * created shared instance.
 */
using System.Drawing;

using TradingPlatform.PresentationLayer.Plugins;
using System.Linq;

namespace WPFCreator;

internal sealed class WPFScreen : INativeScreens
{
    private static WPFScreen instance;
    public static WPFScreen Instance
    {
        get
        {
            instance ??= new WPFScreen();

            return instance;
        }
    }

    public NativeScreen PrimaryScreen
    {
        // Returns the first monitor flagged as primary, or null when none is flagged.
        get => Monitor.AllMonitors
            .Where(m => m.IsPrimary)
            .Select(NativeScreenFromMonitor)
            .FirstOrDefault();
    }

    public NativeScreen[] AllScreens
    {
        get => Monitor.AllMonitors.Select(NativeScreenFromMonitor).ToArray();
    }

    private static NativeScreen NativeScreenFromMonitor(Monitor m)
        => new NativeScreen
        {
            Bounds = FromSystemWindowsRect(m.Bounds),
            WorkingArea = FromSystemWindowsRect(m.WorkingArea)
        };

    private static Rectangle FromSystemWindowsRect(System.Windows.Rect rect)
        => new((int)rect.X, (int)rect.Y, (int)rect.Width, (int)rect.Height);
}

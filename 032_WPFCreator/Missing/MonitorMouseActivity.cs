// Missing from the repository: the desktop-wide mouse monitor WPFPopupWindow registers with. Written from its
// callers: while items are registered, a low-level mouse hook (user32 SetWindowsHookEx, WH_MOUSE_LL) reports every
// button press with its screen position to each item.
using System.Runtime.InteropServices;

namespace WPFCreator;

internal static class MonitorMouseActivity
{
    private const int WH_MOUSE_LL = 14;
    private const int WM_LBUTTONDOWN = 0x0201;
    private const int WM_RBUTTONDOWN = 0x0204;
    private const int WM_MBUTTONDOWN = 0x0207;

    private delegate IntPtr LowLevelMouseProc(int nCode, IntPtr wParam, IntPtr lParam);

    [StructLayout(LayoutKind.Sequential)]
    private struct MSLLHOOKSTRUCT
    {
        public WinAPI.Win32Point pt;
        public uint mouseData;
        public uint flags;
        public uint time;
        public IntPtr dwExtraInfo;
    }

    [DllImport("user32.dll", SetLastError = true)]
    private static extern IntPtr SetWindowsHookEx(int idHook, LowLevelMouseProc lpfn, IntPtr hMod, uint dwThreadId);

    [DllImport("user32.dll", SetLastError = true)]
    [return: MarshalAs(UnmanagedType.Bool)]
    private static extern bool UnhookWindowsHookEx(IntPtr hhk);

    [DllImport("user32.dll")]
    private static extern IntPtr CallNextHookEx(IntPtr hhk, int nCode, IntPtr wParam, IntPtr lParam);

    [DllImport("kernel32.dll", CharSet = CharSet.Unicode)]
    private static extern IntPtr GetModuleHandle(string lpModuleName);

    private static readonly List<IMonitorMouseItem> items = new();
    private static readonly LowLevelMouseProc proc = HookCallback;
    private static IntPtr hook = IntPtr.Zero;

    public static void AddMonitor(IMonitorMouseItem item)
    {
        lock (items)
        {
            if (!items.Contains(item))
                items.Add(item);
            if (hook == IntPtr.Zero)
                hook = SetWindowsHookEx(WH_MOUSE_LL, proc, GetModuleHandle(null), 0);
        }
    }

    public static void RemoveMonitor(IMonitorMouseItem item)
    {
        lock (items)
        {
            items.Remove(item);
            if (items.Count == 0 && hook != IntPtr.Zero)
            {
                UnhookWindowsHookEx(hook);
                hook = IntPtr.Zero;
            }
        }
    }

    private static IntPtr HookCallback(int nCode, IntPtr wParam, IntPtr lParam)
    {
        int msg = (int)wParam;
        if (nCode >= 0 && (msg == WM_LBUTTONDOWN || msg == WM_RBUTTONDOWN || msg == WM_MBUTTONDOWN))
        {
            var info = Marshal.PtrToStructure<MSLLHOOKSTRUCT>(lParam);
            IMonitorMouseItem[] snapshot;
            lock (items)
                snapshot = items.ToArray();
            foreach (var item in snapshot)
                item.MouseAction(info.pt.X, info.pt.Y);
        }
        return CallNextHookEx(hook, nCode, wParam, lParam);
    }
}

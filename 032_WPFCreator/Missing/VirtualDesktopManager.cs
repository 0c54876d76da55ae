// Missing from the repository: which virtual desktop a window is on (MitanoWPFWindow keeps the maximized area
// clear of the control panel only on the panel's desktop). Written from its callers over the Windows shell's
// IVirtualDesktopManager COM interface.
using System.Runtime.InteropServices;

namespace WPFChromiumCreator;

internal sealed class VirtualDesktopManager
{
    [ComImport, Guid("a5cd92ff-29be-454c-8d04-d82879fb3f1b"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    private interface IVirtualDesktopManager
    {
        [PreserveSig] int IsWindowOnCurrentVirtualDesktop(IntPtr topLevelWindow, out int onCurrentDesktop);
        [PreserveSig] int GetWindowDesktopId(IntPtr topLevelWindow, out Guid desktopId);
        [PreserveSig] int MoveWindowToDesktop(IntPtr topLevelWindow, ref Guid desktopId);
    }

    private static readonly Guid CLSID_VirtualDesktopManager = new("aa509086-5ca9-4c25-8f95-589d3c07b48a");

    private static VirtualDesktopManager instance;
    public static VirtualDesktopManager Instance => instance ??= new VirtualDesktopManager();

    private readonly IVirtualDesktopManager manager;

    private VirtualDesktopManager()
    {
        var type = Type.GetTypeFromCLSID(CLSID_VirtualDesktopManager);
        this.manager = (IVirtualDesktopManager)Activator.CreateInstance(type);
    }

    public Guid GetWindowDesktopId(IntPtr hwnd)
    {
        Marshal.ThrowExceptionForHR(this.manager.GetWindowDesktopId(hwnd, out var id));
        return id;
    }
}

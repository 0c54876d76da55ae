// Missing from the repository: the Win32 structures and message numbers the part's imports and window hooks use,
// written from their callers.
using System.Runtime.InteropServices;

namespace WPFCreator.WinAPI;

[StructLayout(LayoutKind.Sequential)]
internal struct Win32Point
{
    public int X;
    public int Y;
}

[StructLayout(LayoutKind.Sequential)]
internal struct POINT
{
    public int x;
    public int y;
}

[StructLayout(LayoutKind.Sequential)]
internal struct LASTINPUTINFO
{
    public uint cbSize;
    public uint dwTime;
}

[StructLayout(LayoutKind.Sequential)]
internal struct MINMAXINFO
{
    public POINT ptReserved;
    public POINT ptMaxSize;
    public POINT ptMaxPosition;
    public POINT ptMinTrackSize;
    public POINT ptMaxTrackSize;
}

[StructLayout(LayoutKind.Sequential, Pack = 0)]
internal struct RECT : IEquatable<RECT>
{
    public int left;
    public int top;
    public int right;
    public int bottom;

    public RECT(int left, int top, int right, int bottom)
    {
        this.left = left;
        this.top = top;
        this.right = right;
        this.bottom = bottom;
    }

    public RECT(RECT rect) : this(rect.left, rect.top, rect.right, rect.bottom) { }

    public int Width => this.right - this.left;
    public int Height => this.bottom - this.top;

    public bool Equals(RECT other) => left == other.left && top == other.top && right == other.right && bottom == other.bottom;
    public override bool Equals(object obj) => obj is RECT r && Equals(r);
    public override int GetHashCode() => HashCode.Combine(left, top, right, bottom);
    public static bool operator ==(RECT a, RECT b) => a.Equals(b);
    public static bool operator !=(RECT a, RECT b) => !a.Equals(b);
}

[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
internal class MONITORINFO
{
    public int cbSize = Marshal.SizeOf(typeof(MONITORINFO));
    public RECT rcMonitor = new RECT();
    public RECT rcWork = new RECT();
    public int dwFlags = 0;
}

internal static class Bit
{
    public static int HiWord(int value) => (value >> 16) & 0xFFFF;
    public static int LoWord(int value) => value & 0xFFFF;
}

internal static class WM
{
    public const int WM_SIZING = 0x0214;
    public const int WM_MOVING = 0x0216;
    public const int WM_ENTERSIZEMOVE = 0x0231;
    public const int WM_EXITSIZEMOVE = 0x0232;
}

/*
 * Reads the system tick count of the last keyboard or mouse input through GetLastInputInfo.
 */
using System;
using System.Runtime.InteropServices;

namespace WPFCreator;

internal static class IdleTimeFinder
{
    public static uint GetIdleTime()
    {

        WinAPI.LASTINPUTINFO lastInPut = new WinAPI.LASTINPUTINFO();
        lastInPut.cbSize = (uint)Marshal.SizeOf(lastInPut);
        WinAPI.WinAPI.GetLastInputInfo(ref lastInPut);

        // Both values are milliseconds since boot; unsigned subtraction keeps the difference
        // correct when the tick count wraps to zero.
        return ((uint)Environment.TickCount - lastInPut.dwTime);
    }

    public static long GetLastInputTime()
    {
        WinAPI.LASTINPUTINFO lastInPut = new WinAPI.LASTINPUTINFO();
        lastInPut.cbSize = (uint)Marshal.SizeOf(lastInPut);
        if (!WinAPI.WinAPI.GetLastInputInfo(ref lastInPut))
        {
            throw new Exception(WinAPI.WinAPI.GetLastError().ToString());
        }

        return lastInPut.dwTime;
    }
}

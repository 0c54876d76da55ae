/*
 * Unsigned numeric codes for Win32 window navigation and the window-text message.
 */
namespace IQFeedVendor;

public enum GetWindow_Cmd : uint {
    GW_HWNDFIRST = 0,
    GW_HWNDLAST = 1,
    GW_HWNDNEXT = 2,
    GW_HWNDPREV = 3,
    GW_OWNER = 4,
    GW_CHILD = 5,
    GW_ENABLEDPOPUP = 6,
    WM_GETTEXT = 13
}

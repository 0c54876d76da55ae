/*
 * Screener scan status. Ready is first, so it is the default value.
 */
namespace ScreenerPanel.Enums;

internal enum ScreenerRunScanStatus
{
    Ready,
    Empty,
    Wait,
    TimeOut,
    Error
}

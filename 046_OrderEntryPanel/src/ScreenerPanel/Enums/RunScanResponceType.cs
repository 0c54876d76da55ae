/*
 * Outcome of a scan run: success, timeout or failure.
 */
namespace ScreenerPanel.Enums;

internal enum RunScanResponceType
{
    Success,
    TimeOut,
    Failure
}

/*
 * Vertical desk table display modes: standard, mirror or mirror-except.
 */
namespace OptionAnalyticsPanel;

public enum OptionDeskVerticalTableDisplayMode
{
    Standard,
    Mirror,
    MirrorExcept
}

/*
 * Severity levels for an info label: general, warning and danger, numbered 0–2.
 */
namespace MarketReplayPanel;

internal enum InfoLabelType
{
    General = 0,
    Warning = 1,
    Danger = 2
}

/*
 * Whether an option position is paper (0) or real (1).
 */
namespace OptionAnalyticsPanel.Business;

public enum OptionAnalyticsPositionType
{
    Paper = 0,

    Real = 1
}

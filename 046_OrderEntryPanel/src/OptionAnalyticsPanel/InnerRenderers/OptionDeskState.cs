/*
 * Desk states: normal, loading, no data or no selected data.
 */
namespace OptionAnalyticsPanel.InnerRenderers;

public enum OptionDeskState
{
    Normal,
    Loading,
    NoData,
    NoSelectedData
}

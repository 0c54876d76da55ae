/*
 * Visibility flags for the metrics and logs tables.
 */
namespace StrategyManagerPanel;

internal interface IStrategyManagerTablesVisibility
{
    bool IsMetricsTableVisible { get; set; }
    bool IsLogsTableVisible { get; set; }
}

/*
 * Selects whether aggressor values come from the data provider or are calculated by the panel.
 */
namespace TimeAndSalesPanel;

internal enum TimeAndSalesPanelAggressorCalculationType
{
    UseFromDataProvider,
    CalculateByPanel
}

/*
 * Contract for one named source of chart export data, which supplies its columns, a hidden flag
 * and the cells of each row by index.
 */
using System.Collections.Generic;
using TradingPlatform.PresentationLayer.Exporting;

namespace ChartPanel.Export
{
    /// <summary>
    /// Initialize is part of the contract alongside the column list and the per-index GetCells.
    /// </summary>
    public interface IChartDataCollector
    {
        string Name { get; }
        IList<ExporterColumn> AllExportColumns { get; }
        bool IsHidden { get; }

        void Initialize();

        IEnumerable<ExporterCell> GetCells(int index);
    }
}

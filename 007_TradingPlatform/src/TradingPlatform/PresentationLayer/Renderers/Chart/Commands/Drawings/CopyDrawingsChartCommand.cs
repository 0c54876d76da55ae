/*
 * Copies drawings into the shared Chart.Clipboard, either the tools selected across all chart
 * windows or every drawing stored for the chart's symbol. Settings gathers that list, and Enabled,
 * the menu text and Execute all use it. The copies are clones stripped of identity and symbol, so
 * a paste can create new drawings from them.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings
{
    public class CopyDrawingsChartCommand : IChartCommand
    {
        private Chart chart;
        private readonly CopyDrawingsScope scope;

        public CopyDrawingsChartCommand(Chart chart, CopyDrawingsScope scope)
        {
            this.chart = chart;
            this.scope = scope;
        }

        public bool Visible => chart != null;

        public bool Enabled => Settings().Any();

        public string VisualName
        {
            get
            {
                // Example: with Selected scope and three selected tools, the text is the first
                // part, then 3, then the second part. One or zero tools give the single-drawing
                // text.
                var count = Settings().Count;
                if (scope != CopyDrawingsScope.Selected)
                    return Loc.CopyAllDrawings;

                if (count <= 1)
                    return Loc.CopySelectedDrawing;

                return $"{Loc.CopySelectedDrawings1}{count}{Loc.CopySelectedDrawings2}";
            }
        }

        public void Execute()
        {
            var drawings = Settings().Cast<DataCacheTool>()
                .Select(a =>
                    {
                        var clone = (DataCacheTool)a.Clone();
                        // Clearing Id, IdNumber and Symbol detaches the copies from the originals.
                        // The chart's symbol is stored once on the clipboard instead.
                        clone.IdNumber = 0;
                        clone.Id = null;
                        clone.Symbol = null;

                        return clone;
                    })
                .Cast<IDrawing>()
                .ToList();

            Chart.Clipboard = new ChartClipboardData(chart.Model?.Symbol, drawings);
        }

        private IList<IDrawing> Settings()
        {
            // Returns an empty list after Dispose, so Enabled turns false.
            if (chart == null)
                return new List<IDrawing>();

            var toolsList = scope == CopyDrawingsScope.Selected
                ? chart.AllWindowsSelectedTools.Select(a => a.dataCacheTool).Cast<IDrawing>()
                : chart.Drawings.GetAll(chart.Model.Symbol);

            return toolsList.ToList();
        }

        public void Dispose()
        {
            chart = null;
        }
    }
}

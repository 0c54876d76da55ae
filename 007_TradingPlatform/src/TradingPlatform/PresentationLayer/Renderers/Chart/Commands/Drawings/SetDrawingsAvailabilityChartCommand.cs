/*
 * Execute keeps only the hovered and selected tools whose drawing can change availability. It
 * records their IdNumber and current Availability in two arrays, paired by index, and then applies
 * the target value through the CompositeToolsCache. Undo finds each recorded id among the
 * renderer's tools and restores its own old value. Undo also collects the drawings it found into
 * pastDrawings, which Redo then sets to the target again. If chart.Drawings is not a
 * CompositeToolsCache, the cached collection is null, and Visible and Enabled are false.
 */
using TradingPlatform.PresentationLayer.Plugins.My.Resources;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.My;
using Chart_IDrawing = TradingPlatform.BusinessLayer.Chart.IDrawing;
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings
{
    /// <summary>
    /// Switches the hovered or selected drawings between all intervals and intervals only. Undo
    /// restores the value each drawing had before the command ran.
    /// </summary>
    public class SetDrawingsAvailabilityChartCommand : IChartCommand, ICheckable, IUndoRedo
    {
        private Chart chart;
        private readonly DrawingAvailability availability;
        private CompositeToolsCache chartDrawingsCollection;
        private int[] pastDrawingsIds;
        private DrawingAvailability[] pastAvailabilities;
        private Chart_IDrawing[] pastDrawings;

        /// <summary>
        /// All is true on an empty list, so with nothing hovered or selected this reports active
        /// whenever the chart exists. A null chart reports false.
        /// </summary>
        public bool IsActive => chart?.AllWindowsHoverAndSelectedTools.All(a => a.dataCacheTool.CanChangeAvailability && a.dataCacheTool.Availability == availability) == true;

        public SetDrawingsAvailabilityChartCommand(Chart chart, DrawingAvailability availability)
        {
            this.chart = chart;
            this.availability = availability;
            // An `as` cast, so any other collection type leaves this field null instead of
            // throwing.
            this.chartDrawingsCollection = this.chart.Drawings as CompositeToolsCache;
        }

        public bool Visible => chart?.AllWindowsHoverAndSelectedTools?.Any() == true && chartDrawingsCollection != null;

        public bool Enabled => chart != null && chartDrawingsCollection != null;

        public string VisualName => 
            availability == DrawingAvailability.IntervalsOnly ? ChartToolbarResources.SetDrawingsAvailabilityIntervalsOnlyLabel : ChartToolbarResources.SetDrawingsAvailabilityAllIntervalsLabel;

        public void Execute()
        {
            // When no eligible drawing is found, nothing changes and the arrays from an earlier
            // run are kept.
            if (chart?.ToolsRenderer.GetHoverAndSelectedToolsList().Where(a => a.dataCacheTool.CanChangeAvailability).ToList() is List<ToolView> drawings && drawings.Any())
            {
                // Both arrays use the same order, so index i pairs an id with its old value. For
                // example, drawings 5 and 9 holding AllIntervals and IntervalsOnly give [5, 9] and
                // [AllIntervals, IntervalsOnly].
                pastDrawingsIds = drawings.Select(a => a.dataCacheTool.IdNumber).ToArray();
                pastAvailabilities = drawings.Select(a => a.dataCacheTool.Availability).ToArray();
                SetDrawingsAvailabilityForDrawings(drawings.Select(a => a.dataCacheTool), availability);
            }
        }

        private void SetDrawingsAvailabilityForDrawings(IEnumerable<Chart_IDrawing> drawings, DrawingAvailability availability)
        {
            foreach (var d in drawings)
            {
                chartDrawingsCollection.SetDrawingAvailability(d, availability);
            }
        }

        public bool CanUndo()
        {
            return chart?.GoingToDispose == false;
        }

        public void Undo()
        {
            if (pastDrawingsIds == null)
                return;

            // Ids that no longer match any tool are dropped, so pastDrawings can be shorter than
            // pastDrawingsIds. Redo then only touches the drawings found here.
            pastDrawings = pastDrawingsIds.Select(id => chart.ToolsRenderer.AllTools.FirstOrDefault(a => a.dataCacheTool.IdNumber == id)).
                Where(a => a != null).Select(a => a.dataCacheTool).OfType<Chart_IDrawing>().ToArray();
            // Each drawing found gets back the value it had before the command ran.
            for (int i = 0; i < pastDrawingsIds.Length; i++)
            {
                var id = pastDrawingsIds[i];
                // The first tool with a matching IdNumber is used. An id with no match is skipped,
                // and the index still stays aligned with pastAvailabilities.
                if (chart.ToolsRenderer.AllTools.FirstOrDefault(a => a.dataCacheTool.IdNumber == id)?.dataCacheTool is Chart_IDrawing drawing)
                    chartDrawingsCollection.SetDrawingAvailability(drawing, pastAvailabilities[i]);
            }
        }

        public bool CanRedo()
        {
            return chart?.GoingToDispose == false;
        }

        public void Redo()
        {
            // Redo does nothing until Undo has filled pastDrawings.
            if (pastDrawings == null)
                return;

            SetDrawingsAvailabilityForDrawings(pastDrawings, availability);
        }

        public void Dispose()
        {
            // A null chart makes CanUndo and CanRedo false afterwards.
            chart = null;
            chartDrawingsCollection = null;
        }
    }
}

/*
 * Adds a copy of an existing tool's drawing to the chart and starts moving it at once, as one
 * undoable long-running command. Execute clones the template drawing, adds it, finds the
 * renderer's tool view for the new Id and selects it at the mouse point. It then hands over to the
 * base class, which saves the points and registers the tool as moving. Undo removes the whole
 * drawing rather than restoring points, and Redo adds the same clone again.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using IDrawing=TradingPlatform.BusinessLayer.Chart.IDrawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings
{
    internal class MovingDrawingAdd : MovingDrawingsChartCommand
    {
        private ToolView tool;
        private Point mouseLocation;
        public MovingDrawingAdd(IChartDrawingsCollection drawingsCollection, ChartToolRenderer toolRenderer, ToolView tool, Point mouseLocation) :
            base(drawingsCollection, toolRenderer, true)
        {
            this.tool = tool;
            // A fresh GUID keeps DrawingId non-empty before Execute runs; Execute replaces it with
            // the Id of the added clone.
            DrawingId = Guid.NewGuid().ToString();
            this.mouseLocation = mouseLocation;
        }

        public override bool Visible => ToolRenderer != null && tool != null;

        public override bool Enabled => ToolRenderer != null && tool != null && tool.dataCacheTool.Type != DrawingType.Unknown;

        public override string VisualName => Loc.Selecting;

        /// <summary>
        /// Reports the base type as its key, so this command is keyed the same as an ordinary move.
        /// </summary>
        public override object Key => typeof(MovingDrawingsChartCommand);

        public override void Execute()
        {
            Drawing = (DataCacheTool)tool.dataCacheTool.Clone();
            Drawing.State = DrawingState.Normal;
            DrawingsCollection.Add(Drawing);
            DrawingId = Drawing.Id;

            // Expects the renderer to hold a view for the clone once Add returns.
            MovingTool = ToolRenderer.AllTools.Find(a => a.dataCacheTool.Id == DrawingId);
            MovingTool.SelectTool(mouseLocation);

            base.Execute();
        }

        public override bool CanUndo()
        {
            return base.CanUndo();
        }

        public override void Undo()
        {
            var drawing = DrawingsCollection.FindById(DrawingId);
            if (drawing == null)
                return;

            DrawingsCollection.Remove(drawing);
        }

        public override bool CanRedo()
        {
            return base.CanRedo();
        }

        public override void Redo()
        {
            // There is nothing to add again if Execute never ran.
            if (Drawing == null)
                return;

            DrawingsCollection.Add(Drawing);
            DrawingId = Drawing.Id;
        }

        public override void Dispose()
        {
            tool = null;
            base.Dispose();
        }
    }
}

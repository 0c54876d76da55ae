/*
 * Records one interactive move of a chart drawing so that it can be undone and redone. Execute
 * saves the drawing's points, plus screen points for fixed-location drawings, and registers the
 * tool in the renderer's moving set. CancelExecuting ends the move, unregisters the tool and saves
 * the final points. Undo and Redo find the drawing by Id and assign the saved arrays, so the calls
 * must come in order: Undo needs Execute's points, and Redo needs CancelExecuting's.
 */
using TradingPlatform.BusinessLayer.Chart;
using IDrawing=TradingPlatform.BusinessLayer.Chart.IDrawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings
{
    public class MovingDrawingsChartCommand : ILongRunningChartCommand, IUndoRedo
    {
        protected readonly IChartDrawingsCollection DrawingsCollection;
        protected ChartToolRenderer ToolRenderer;
        protected ToolView MovingTool;
        protected DataCacheTool Drawing;
        /// <summary>
        /// When false, the command is hidden and disabled; only a command that begins a move is
        /// offered.
        /// </summary>
        private readonly bool isBegin;
        /// <summary>
        /// Undo and Redo find the drawing through this Id rather than the stored reference, because
        /// the collection's instance may have been replaced.
        /// </summary>
        protected string DrawingId;

        private double[][] undoPoints;
        private double[][] redoPoints;

        private int[][] undoScreenPoints;
        private int[][] redoScreenPoints;

        /// <summary>
        /// For subclasses that set MovingTool, Drawing and DrawingId themselves.
        /// </summary>
        protected MovingDrawingsChartCommand(IChartDrawingsCollection drawingsCollection, ChartToolRenderer toolRenderer, bool isBegin)
        {
            DrawingsCollection = drawingsCollection;
            ToolRenderer = toolRenderer;
            this.isBegin = isBegin;
        }
        public MovingDrawingsChartCommand(IChartDrawingsCollection drawingsCollection, ChartToolRenderer toolRenderer, ToolView movingTool, bool isBegin)
        {
            DrawingsCollection = drawingsCollection;
            ToolRenderer = toolRenderer;
            MovingTool = movingTool;
            Drawing = MovingTool?.dataCacheTool;
            this.isBegin = isBegin;
            DrawingId = Drawing?.Id;
        }

        public virtual bool Visible => isBegin && ToolRenderer != null && MovingTool != null;

        public virtual bool Enabled => isBegin && ToolRenderer != null && MovingTool != null;

        public virtual string VisualName => Loc.MoveDrawing;

        /// <summary>
        /// Keyed by runtime type, so each subclass has its own key.
        /// </summary>
        public virtual object Key => GetType();

        public virtual void Execute()
        {
            undoPoints = MovingTool.dataCacheTool.CopyPoints();
            // Screen points are saved only for fixed-location drawings, which also keep their
            // position in screen coordinates.
            if (MovingTool.dataCacheTool is IFixLocationDrawing)
                undoScreenPoints = MovingTool.CopyScreenPoints();

            ToolRenderer.MovingTools.Add(MovingTool);
        }

        public virtual bool CancelExecuting(CancelReason reason)
        {
            // With no tool there is nothing to finish, and the cancel is still reported as
            // handled.
            if (MovingTool == null)
                return true;

            if (MovingTool.movement.IsMoving)
            {
                // When Escape ends a drag, the trading tool's error mode is turned on for just the
                // finishing call.
                if (reason == CancelReason.EscapePressed && MovingTool is TradingToolViewBase tool)
                {
                    tool.SetErrorMode(true);
                    MovingTool.ProcessMoveFinish();
                    tool.SetErrorMode(false);
                }
                else
                    MovingTool.ProcessMoveFinish();
            }
            else
                MovingTool.ProcessClick();

            MovingTool.ProcessDeactivate();
            ToolRenderer.MovingTools.Remove(MovingTool);

            // Saved after the move has finished, so these are the final positions that Redo
            // restores.
            redoPoints = MovingTool.dataCacheTool.CopyPoints();
            redoScreenPoints = MovingTool.CopyScreenPoints();

            return true;
        }

        public virtual bool CanUndo() => Drawing != null && Drawing.Type != DrawingType.Unknown;

        public virtual void Undo()
        {
            if (string.IsNullOrEmpty(DrawingId))
                return;

            Drawing = DrawingsCollection.FindById(DrawingId) as DataCacheTool;
            // If the drawing is no longer in the collection, the points are skipped, but the
            // screen points below are still restored on the moving tool.
            if(Drawing != null)
                Drawing.Points = undoPoints;

            if (MovingTool?.dataCacheTool is IFixLocationDrawing)
                MovingTool.screenPoints = undoScreenPoints;
        }

        public virtual bool CanRedo() => Drawing != null && Drawing.Type != DrawingType.Unknown;

        public virtual void Redo()
        {
            if (string.IsNullOrEmpty(DrawingId))
                return;

            Drawing = DrawingsCollection.FindById(DrawingId) as DataCacheTool;
            if (Drawing != null)
                Drawing.Points = redoPoints;

            if (MovingTool?.dataCacheTool is IFixLocationDrawing)
                MovingTool.screenPoints = redoScreenPoints;
        }

        public virtual void Dispose()
        {
            ToolRenderer = null;
            MovingTool = null;
            Drawing = null;
        }
    }
}

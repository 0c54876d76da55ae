/*
 * Sets one chart window's scale behavior to a value fixed at construction. Execute remembers the
 * window's previous behavior so Undo can put it back, while Redo applies the fixed value again
 * without re-reading the old one. The item is checked when the window already uses this behavior,
 * and its label is that behavior's description.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General
{
    public class SetScaleBehaviorChartCommand : IChartCommand, IDisposable, ICheckable, IUndoRedo
    {
        private ChartWindow chartWindow;
        private readonly ChartWindowScaleBehavior behavior;
        /// <summary>
        /// Holds the behavior that was in force the last time Execute ran; Undo writes it back.
        /// </summary>
        private ChartWindowScaleBehavior oldBehavior;
        public bool IsActive
        {
            get
            {
                return chartWindow != null && chartWindow.ScaleBehavior == behavior;
            }
        }
        public bool Visible
        {
            get
            {
                return chartWindow != null;
            }
        }
        public bool Enabled
        {
            get
            {
                return chartWindow != null;
            }
        }
        public string VisualName
        {
            get
            {
                return behavior.GetDescription();
            }
        }
        public SetScaleBehaviorChartCommand(ChartWindow chartWindow, ChartWindowScaleBehavior behavior)
        {
            this.chartWindow = chartWindow;
            this.behavior = behavior;
        }
        public void Execute()
        {
            // Redo skips this capture, so after Execute, Undo and Redo the saved value is still
            // the original one, and a second Undo restores it.
            oldBehavior = chartWindow.ScaleBehavior;
            ExecuteCommand(behavior);
        }
        private void ExecuteCommand(ChartWindowScaleBehavior behavior)
        {
            chartWindow.ScaleBehavior = behavior;
        }
        public bool CanUndo()
        {
            ChartWindow chartWindow = this.chartWindow;
            return chartWindow != null && chartWindow.IsAlive;
        }
        public void Undo()
        {
            ExecuteCommand(oldBehavior);
        }
        public bool CanRedo()
        {
            ChartWindow chartWindow = this.chartWindow;
            return chartWindow != null && chartWindow.IsAlive;
        }
        public void Redo()
        {
            ExecuteCommand(behavior);
        }
        public void Dispose()
        {
            chartWindow = null;
        }
    }
}

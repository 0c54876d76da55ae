/*
 * Removes a set of chart drawings, decides what to do with locked ones, and supports undo and redo
 * of the removal. Subclasses supply the candidates through GetToolsToRemove. Execute filters them
 * by the lock rules and passes the result to RemoveTools. RemoveTools snapshots each drawing into
 * removedDrawings and then removes it from Chart.Drawings. Undo rebuilds new drawings from those
 * snapshots and keeps them in restoredDrawings, and Redo removes exactly those instances. So Undo
 * does nothing until a removal has run, and Redo does nothing until Undo has run.
 */
using My = TradingPlatform.PresentationLayer.Plugins.My;
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using Chart_IDrawing = TradingPlatform.BusinessLayer.Chart.IDrawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings
{
    public abstract class BaseRemoveMultipleDrawingsChartCommand : IChartCommand, IUndoRedo
    {
        private Action onRemoved;

        protected Chart Chart;
        /// <summary>
        /// Snapshots taken by the last RemoveTools call. It stays null until then, and each removal
        /// replaces it.
        /// </summary>
        private List<DrawingTempData> removedDrawings;
        /// <summary>
        /// Drawings created by the last Undo. Redo must remove these new instances because the
        /// originals no longer exist in the collection.
        /// </summary>
        private List<Chart_IDrawing> restoredDrawings;

        public abstract bool Visible { get; }
        public abstract string VisualName { get; }
        /// <summary>
        /// Returning null or an empty array makes Execute a no-op, and OnRemoved is then not
        /// raised.
        /// </summary>
        protected abstract ToolView[] GetToolsToRemove();
        public Action OnRemoved { get => onRemoved; set => onRemoved = value; }

        public BaseRemoveMultipleDrawingsChartCommand(Chart chart) 
        {
            Chart = chart;
        }
        public bool Enabled => true;

        public void Execute()
        {
            var toolsToRemove = GetToolsToRemove();
            if (toolsToRemove == null || toolsToRemove.Length == 0)
                return;
        
            // Locked drawings are handled in one of three ways: ask the user, reuse a stored
            // answer, or by default leave them in place.
            if (toolsToRemove.Any(a => a.Locked))
            {
                var msg = 
                    Application.Instance.Settings.GetSettingValue(My.ChartObjectResources.MsgShowRemoveLockedConfirmationAlways);
                // The setting is only honoured when it holds a bool true. A missing or non-bool
                // value falls through to the stored-answer branch.
                if (msg is bool && (bool)msg)
                {
                    var testBox = new MessageBoxParameters
                    {
                        Message = loc._(My.ChartObjectResources.MsgDoYouWantToRemoveLockedDrawings, null, "This is when removing locked drawings with remove command and this will appear in in a message as question"),
                        Buttons = MessageBoxButton.YesNo,
                        AllowShowNextTime = true,
                        NotShowNextTime = false,
                    };
                    // The dialog is asynchronous, so removal happens only inside this callback,
                    // after Execute has already returned.
                    testBox.Callback = new MessageBoxCallback((answer) =>
                    {
                        // The inverted checkbox is stored, so ticking "do not show next time"
                        // makes later runs skip the dialog and reuse the answer saved on the next
                        // line.
                        Application.Instance.Settings.SetSettingValue(My.ChartObjectResources.MsgShowRemoveLockedConfirmationAlways, !testBox.NotShowNextTime);
                        Application.Instance.Settings.SetSettingValue(My.ChartObjectResources.MsgRemoveLockedConfirmationAnswer, answer == MessageBoxResult.Yes);

                        if (answer == MessageBoxResult.Yes)
                            RemoveTools(toolsToRemove);

                        // A No keeps locked drawings and still removes the unlocked ones. Any
                        // answer other than Yes or No removes nothing.
                        if (answer == MessageBoxResult.No)
                            RemoveTools(toolsToRemove.Where(a => !a.Locked).ToArray());
                    });

                    Application.Instance.Notifications.ShowMessageBox(testBox, null);
                    return;
                }
                else
                {
                    // No dialog is shown here, so the answer saved by an earlier dialog decides
                    // the outcome.
                    var answer = 
                        Application.Instance.Settings.GetSettingValue(My.ChartObjectResources.MsgRemoveLockedConfirmationAnswer) as bool?;
                    if (answer != null)
                    {
                        if ((bool)answer)
                        {
                            RemoveTools(toolsToRemove);
                            return;
                        }
                        else
                        {
                            RemoveTools(toolsToRemove.Where(a => !a.Locked).ToArray());
                            return;
                        }
                    }
                    else
                    {
                        // With no saved answer, only unlocked drawings are removed.
                        RemoveTools(toolsToRemove.Where(a => !a.Locked).ToArray());
                        return;
                    }
                }
            }

            RemoveTools(toolsToRemove);
        }

        private void RemoveTools(ToolView[] toolViews)
        {
            // The snapshot must be taken before removal, because it is the only data Undo has to
            // rebuild from. An empty array (for example, every tool locked and the answer No)
            // still replaces the snapshot with an empty list and raises OnRemoved.
            removedDrawings = toolViews.Select(a => new DrawingTempData(a.dataCacheTool)).ToList();

            foreach (var drawing in toolViews)
                Chart.Drawings.Remove(drawing.dataCacheTool);
            OnRemoved?.Invoke();
        }

        public bool CanUndo()
        {
            // A null Chart, as after Dispose, makes the comparison false, so undo is refused once
            // the chart is gone or about to be disposed.
            return Chart?.GoingToDispose == false;
        }

        public void Undo()
        {
            if (removedDrawings == null)
                return;

            restoredDrawings = new List<Chart_IDrawing>();
            foreach (var dr in removedDrawings)
            {
                // Each snapshot becomes a new drawing of the same type with the saved settings.
                // The saved IdNumber is written back after the drawing has been added to the
                // chart.
                var drawing = DataCacheTool.Create(dr.Type);
                drawing.Settings = dr.Settings;
                Chart.Drawings.Add(drawing);
                restoredDrawings.Add(drawing);
                drawing.IdNumber = dr.IdNumber;
            }
        }

        public bool CanRedo()
        {
            return Chart?.GoingToDispose == false;
        }

        public void Redo()
        {
            if (restoredDrawings == null)
                return;

            foreach (var drawing in restoredDrawings)
                Chart.Drawings.Remove(drawing);
        }

        /// <summary>
        /// Clearing Chart makes CanUndo and CanRedo return false from then on.
        /// </summary>
        public virtual void Dispose()
        {
            Chart = null;
        }
    }
}

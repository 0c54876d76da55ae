/*
 * Replaces the context-toolbar settings of one drawing and lets the change be undone and redone.
 * The drawing's Id is captured at construction. Undo and Redo look the drawing up again by that Id
 * in the drawings collection, so they act on whatever object currently carries that Id. Execute
 * saves the current settings into pastSettings before writing the new list. Undo writes
 * pastSettings back, and Redo reruns Execute.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.My;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using Chart_ChartDrawingsCollection = TradingPlatform.BusinessLayer.Chart.IChartDrawingsCollection;
using Chart_IDrawing = TradingPlatform.BusinessLayer.Chart.IDrawing;
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings
{
    public class SetDrawingContextSettingsChartCommand : IChartCommand, IUndoRedo
    {
        private Chart_ChartDrawingsCollection drawingsCollection;
        private IChartContextToolbar toolbar;
        private readonly IList<SettingItem> settings;
        private readonly string drawingId;
        private IList<SettingItem> pastSettings;

        public SetDrawingContextSettingsChartCommand(Chart_ChartDrawingsCollection drawingsCollection, IChartContextToolbar drawing, IList<SettingItem> settings)
        {
            this.drawingsCollection = drawingsCollection;
            this.toolbar = drawing;
            this.settings = settings;
            // The toolbar object must also be an IDrawing for this cast to succeed. A null toolbar
            // leaves drawingId null, which turns Undo and Redo into no-ops.
            drawingId = ((Chart_IDrawing)this.toolbar)?.Id;
        }

        public bool Visible => drawingsCollection != null && toolbar != null && settings != null;
        public bool Enabled => drawingsCollection != null && toolbar != null && settings != null;

        public string VisualName => ChartObjectResources.TitleSetToolbarSettings;

        public void Execute()
        {
            if (toolbar == null)
                return;

            // On Redo this re-reads the settings that Undo restored, so pastSettings still holds
            // the values from before the first Execute.
            pastSettings = toolbar.ContextSettings;
            toolbar.ContextSettings = settings;
        }

        public bool CanUndo()
        {
            // Undo and redo are allowed only for collections that implement ILifeless and report
            // IsAlive. Any other collection, or a null one after Dispose, refuses.
            return drawingsCollection is ILifeless && ((ILifeless)drawingsCollection).IsAlive;
        }

        public void Undo()
        {
            // Undo before any Execute has nothing to restore.
            if (pastSettings == null || string.IsNullOrEmpty(drawingId))
                return;

            // The stored toolbar is replaced by the lookup result. If the Id is no longer found,
            // or the match is not a context toolbar, toolbar becomes null and Undo stops.
            toolbar = drawingsCollection.FindById(drawingId) as IChartContextToolbar;

            if (toolbar == null)
                return;

            toolbar.ContextSettings = pastSettings;
        }

        public bool CanRedo()
        {
            return drawingsCollection is ILifeless && ((ILifeless)drawingsCollection).IsAlive;
        }

        public void Redo()
        {
            if (string.IsNullOrEmpty(drawingId))
                return;

            // If the lookup fails, toolbar is null and Execute returns without changing anything.
            toolbar = drawingsCollection.FindById(drawingId) as IChartContextToolbar;

            Execute();
        }

        public void Dispose()
        {
            // After this, CanUndo and CanRedo return false because the collection is null.
            drawingsCollection = null;
            toolbar = null;
        }
    }
}

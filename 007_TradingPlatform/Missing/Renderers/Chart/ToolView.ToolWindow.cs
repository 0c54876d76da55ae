// Chart centre: the tool window of a drawing's view, which the "show/hide all objects" command shows again
// for the selected drawings. The chart's tool window is its drawing-settings toolbar, which serves the one selected
// view; showing it for a view keeps that view selected, so the toolbar takes it up on the next draw.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public abstract partial class ToolView
    {
        private ToolViewWindow toolWindowRenderer;

        internal ToolViewWindow ToolWindowRenderer => this.toolWindowRenderer ??= new ToolViewWindow(this);
    }

    /// <summary>A drawing view's tool window (the chart's drawing-settings toolbar for that view).</summary>
    internal sealed class ToolViewWindow
    {
        private readonly ToolView view;

        public ToolViewWindow(ToolView view) => this.view = view;

        /// <summary>Shows the window for its view: the view is (kept) selected, which the toolbar follows.</summary>
        public void Show()
        {
            if (this.view.dataCacheTool != null)
                this.view.SelectTool();
        }
    }
}

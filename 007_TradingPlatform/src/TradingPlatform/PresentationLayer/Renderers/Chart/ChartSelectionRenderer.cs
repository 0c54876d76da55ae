using System.Drawing;
using System.Drawing.Drawing2D;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Implements drwing tool selection area by mouse clicking and moving to draw area on chart graphics context
    /// </summary>
    public class ChartSelectionRenderer : ChartBaseRenderer
    {
        /// <summary>
        /// Chart.
        /// </summary>
        Chart m_chart;
        /// <summary>
        /// Select area.
        /// </summary>
        Rectangle m_area;
        /// <summary>
        /// If true - Selection drawing is active.
        /// </summary>
        public bool Active;
        /// <summary>
        /// If true - Mouse is pressed.
        /// </summary>
        public bool pressed;
        /// <summary>
        /// Current chart window.
        /// </summary>
        ChartWindow _currentWindow;
        /// <summary>
        /// Brush.
        /// </summary>
        Brush _brush;
        /// <summary>
        /// Pen.
        /// </summary>
        Pen _pen;
        /// <summary>
        /// Creates instance of ChartSelectionRenderer class
        /// </summary>
        /// <param name="chart">chart.</param>
        public ChartSelectionRenderer(Chart chart)
        {
            this.m_chart = chart;
            this.m_area = Rectangle.Empty;
            this.ThemeChanged(true);
        }
        /// <summary>
        /// Selects the tools inside the selected area.
        /// </summary>
        void SelectToolsInArea()
        {
            m_chart.ToolsRenderer.SelectToolsByRect(ChartUtils.AbsRectangle(this.m_area));
        }
        /// <summary>
        /// Mouse press event
        /// </summary>
        /// <param name="e">MouseEventArgs</param>
        public override bool ProcessMouseDown(TradingPlatform.BusinessLayer.Chart.ChartMouseNativeEventArgs e)
        {
            ChartWindow window = m_chart.GetWindowByPoint(e.Location);
            if (Active && e.Button == MouseButtons.Left && window != null)
            {
                this.pressed = true;
                // The press point is the fixed corner; width and height taken on mouse move may be
                // negative, and AbsRectangle normalizes them.
                this.m_area.X = e.X;
                this.m_area.Y = e.Y;
                this._currentWindow = window;
                return true;
            }
            return base.ProcessMouseDown(e);
        }
        /// <summary>
        /// Mouse move event
        /// </summary>
        /// <param name="e">MouseEventArgs</param>
        public override bool ProcessMouseMove(TradingPlatform.BusinessLayer.Chart.ChartMouseNativeEventArgs e)
        {
            if (Active && this.pressed)
            {
                this.m_area.Width = e.X - this.m_area.X;
                this.m_area.Height = e.Y - this.m_area.Y;
                e.NeedRedraw = true;
            }
            return base.ProcessMouseMove(e);
        }
        /// <summary>
        /// Mouse up
        /// </summary>
        /// <param name="e">MouseEventArgs</param>
        public override bool ProcessMouseUp(TradingPlatform.BusinessLayer.Chart.ChartMouseNativeEventArgs e)
        {
            this.pressed = false;
            if (Active && e.Button == MouseButtons.Left)
            {
                // The selection is applied even when the mouse never moved, with whatever width
                // and height remain from earlier moves.
                SelectToolsInArea();

                this.m_area = Rectangle.Empty;
            }
            return base.ProcessMouseUp(e);
        }
        /// <summary>
        /// Draw selection area on passed graphics
        /// </summary>
        /// <param name="gr">Graphics context to use for drawing</param>
        /// <param name="window">window graphics container</param>
        /// <param name="windowsContainer">container for all graphics containers</param>
        /// <param name="advParams">additional draw parameters</param>
        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            if (this.Active && this.pressed && _currentWindow != null)
            {
                // Drawing is clipped to the window where the drag started, even when the cursor
                // moves into another window.
                gr.SetClip(this._currentWindow.ClientRectangle);
                Rectangle r = ChartUtils.AbsRectangle(this.m_area);
                gr.DrawRectangle(_pen, r);
                gr.FillRectangle(_brush, r);
                gr.ResetClip();
            }

            base.Draw(gr, window, windowsContainer, advParams);
        }

        /// <summary>
        /// Released unmanaged and - optionally - managed resources
        /// </summary>
        public override void Dispose()
        {
            this.m_chart = null;
            base.Dispose();
        }
        /// <summary>
        /// Recreates selection pen and brush from the selected theme.
        /// </summary>
        /// <param name="applyToTable">Refresh all symbols</param>
        public override void ThemeChanged(bool applyToTable)
        {
            base.ThemeChanged(applyToTable);

            // Each theme change makes a new pen and brush.
            _pen = new Pen(Application.Instance.Themes.SelectedTheme.AccentColor);
            _brush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentColor);
        }
    }
}

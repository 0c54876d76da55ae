/*
 * Places a cluster info window beside the last recorded pointer point inside a chart window.
 * Callers keep the pointer state in the properties, and LastMouseMove must be set before
 * UpdateInfoWindowDocking runs. That method rewrites the passed rectangle by reference. It first
 * offsets the window below and to the right of the point. Near the right edge it flips the window
 * to the left, and also upward when it is near the bottom, then clamps it into the chart's client
 * area and always reports no docking.
 */
using System.Drawing;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Cluster.Imbalance;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Cluster
{
    internal class ClusterInfoWindowManager : InfoWindowManager
    {

        #region Fields

        /// <summary>
        /// Pointer state kept for callers; of these fields only lastMouseMove feeds the placement
        /// below.
        /// </summary>
        private Point                currentMousePosition;
        private bool                 isMousein;
        private Point                lastMouseMove;
        private bool                 isMouseLeaveChart;
        
        /// <summary>
        /// Supplies the client rectangle and top padding that bound the info window.
        /// </summary>
        private ChartWindow          chartWindow;

        /// <summary>
        /// Gap between the pointer and the nearest window corner, applied on both axes.
        /// </summary>
        private const int placementOffset = 15;
        
        #endregion

        #region Properties

        /// <summary>
        /// return curremt mose position
        /// </summary>
        public Point CurrentMousePosition
        {
            get => this.currentMousePosition;
            set => this.currentMousePosition = value;
        }

        /// <summary>
        /// retur true if in chart
        /// </summary>
        public bool IsMouseIn
        {
            get => this.isMousein;
            set => this.isMousein = value;
        }

        /// <summary>
        /// last mouse move in chart. Use for placment of info window for clusters
        /// </summary>
        public Point LastMouseMove
        {
            get => this.lastMouseMove;
            set => this.lastMouseMove = value;
        }

        /// <summary>
        /// if mouse outside of chart
        /// </summary>
        public bool IsMouseLeaveChart
        {
            get => this.isMouseLeaveChart;
            set => this.isMouseLeaveChart = value;
        }

        #endregion

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="chartWindow"></param>
        public ClusterInfoWindowManager(ChartWindow chartWindow) => this.chartWindow = chartWindow;

        /// <summary>
        /// set settings position
        /// </summary>
        public InfoWindowDockingType UpdateInfoWindowDocking(ref Rectangle currentLocation, InfoWindowDockingType currentAction, Rectangle previousLocation, Rectangle actualLocation)
        {

            currentLocation.Location = new Point(this.LastMouseMove.X + placementOffset, this.LastMouseMove.Y + placementOffset);
            
            // Example: pointer X 900, window width 200 and client right 1000 give 900 + 15 + 200 =
            // 1115, so the window flips left to X = 900 - 15 - 200 = 685.
            if (this.LastMouseMove.X + placementOffset + currentLocation.Width >= this.chartWindow.ClientRectangle.Right)
            {
                currentLocation.X = this.LastMouseMove.X - placementOffset - currentLocation.Width;

                // The upward flip is tried only in this right-edge case; elsewhere a window that
                // sits too low is moved up by the clamp below.
                if (this.LastMouseMove.Y + placementOffset + currentLocation.Height + this.chartWindow.PaddingTop > this.chartWindow.ClientRectangle.Bottom)
                {
                    currentLocation.Y = this.LastMouseMove.Y - placementOffset - currentLocation.Height;
                }
            }

            // Example: client height 600, padding 20 and a window 150 high at Y 550 give bottom
            // 700 > 620, so Y becomes 470.
            if (currentLocation.Bottom > this.chartWindow.ClientRectangle.Height + this.chartWindow.PaddingTop)
            {
                currentLocation.Y = this.chartWindow.ClientRectangle.Height + this.chartWindow.PaddingTop - currentLocation.Height;
            }

            if (currentLocation.Right > this.chartWindow.ClientRectangle.Right)
            {
                currentLocation.X = this.chartWindow.ClientRectangle.Right - currentLocation.Width;
            }

            return InfoWindowDockingType.None;
        }

    }

}

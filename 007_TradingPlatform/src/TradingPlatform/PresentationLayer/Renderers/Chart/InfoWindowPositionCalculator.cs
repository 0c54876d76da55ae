/*
 * The info window's bounds and docking state are worked out from mouse movement inside the chart
 * window's client rectangle. The caller sets LastMouseMove, CurrentMousePosition and the mouse
 * flags. The method then shifts the bounds by the mouse offset and picks a docking mode through an
 * ordered if/else chain. It updates LastMouseMove itself only on the two branches that undock.
 */
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal class InfoWindowPositionCalculator : 난.IInfoWindowPlacement
    {
        public System.Drawing.Point LastMouseMove
        {
            get { return _lastMouseMove; }
            set { _lastMouseMove = value; }
        }

        public Point CurrentMousePosition 
        { 
            get { return _currentMousePosition; }
            set { _currentMousePosition = value; }
        }

        public bool IsMouseIn { get; set; }

        public bool IsMouseLeaveChart { get; set; }

        private Point _lastMouseMove;
        private Point _currentMousePosition;
        private ChartWindow _chart;

        public InfoWindowPositionCalculator(ChartWindow chart)
        {
            _chart = chart;
        }

        public InfoWindow.InfoWindowDockingType 낿(ref Rectangle info_windowBounds,
            InfoWindow.InfoWindowDockingType dockingType,
            Rectangle designRect, Rectangle contentRect)
        {
            // The offset is the current position minus the last recorded one. For example, last
            // (100,50) and current (110,45) give an offset of (10,-5), which moves the bounds
            // right and up.
            int prevMouseX = LastMouseMove.X, mouseOffsetX = CurrentMousePosition.X - prevMouseX;
            int prevMouseY = LastMouseMove.Y, mouseOffsetY = CurrentMousePosition.Y - prevMouseY;

            info_windowBounds.X += mouseOffsetX;
            info_windowBounds.Y += mouseOffsetY;
            // When the content is at least as tall as the chart, a downward move while docked at
            // the Top switches to Bottom. An upward move while docked at the Bottom does the
            // reverse. These cases return at once, and the bounds keep only the shift and skip all
            // clamping below.
            if (mouseOffsetY != 0 && dockingType == InfoWindow.InfoWindowDockingType.Top && mouseOffsetY > 0)
            {
                if(contentRect.Height >= _chart.ClientRectangle.Height)
                {
                    return InfoWindow.InfoWindowDockingType.Bottom;
                }
            }
            else if (mouseOffsetY != 0 && dockingType == InfoWindow.InfoWindowDockingType.Bottom && mouseOffsetY < 0)
            {
                
                if (contentRect.Height >= _chart.ClientRectangle.Height)
                {
                    return InfoWindow.InfoWindowDockingType.Top;
                }
            }

            // If the mouse or the window's top is above the chart, the window docks at the Top at
            // the chart's top-left corner.
            if (CurrentMousePosition.Y < _chart.ClientRectangle.Y || info_windowBounds.Y < _chart.ClientRectangle.Y)
            {
                dockingType = InfoWindow.InfoWindowDockingType.Top;

                info_windowBounds.Location = _chart.ClientRectangle.Location;
            }
            else if (((mouseOffsetY > 0 || CurrentMousePosition.Y > _chart.ClientRectangle.Bottom - designRect.Height) && dockingType == InfoWindow.InfoWindowDockingType.Bottom) ||
                info_windowBounds.Bottom > _chart.ClientRectangle.Bottom)
            {
                // Bottom docking puts the window's design height flush with the chart bottom at
                // the left edge.
                dockingType = InfoWindow.InfoWindowDockingType.Bottom;
                info_windowBounds.X = _chart.ClientRectangle.X;
                info_windowBounds.Y = _chart.ClientRectangle.Bottom - designRect.Height;
            }
            else if (((dockingType == InfoWindow.InfoWindowDockingType.Top && info_windowBounds.Y > _chart.ClientRectangle.Y + 2) ||
                (!IsMouseIn && _chart.ClientRectangle.Contains(CurrentMousePosition) && IsMouseLeaveChart)))  
            {
                // The window undocks to the cursor when it is pulled more than 2 pixels below the
                // top while Top-docked. It also undocks when the cursor is back inside after
                // leaving and IsMouseIn is false. Resetting LastMouseMove makes the next offset
                // start from zero.
                dockingType = InfoWindow.InfoWindowDockingType.None;
                info_windowBounds.Location = LastMouseMove = CurrentMousePosition;
            }
            else if (dockingType == InfoWindow.InfoWindowDockingType.Bottom && mouseOffsetY < 0)
            {
                // An upward move while Bottom-docked undocks the window and places it above the
                // cursor. For example, cursor Y 400 and content height 120 give Y 280.
                dockingType = InfoWindow.InfoWindowDockingType.None;
                LastMouseMove = CurrentMousePosition;
                info_windowBounds.Location = new Point(LastMouseMove.X, LastMouseMove.Y - contentRect.Height);
            }
            else if (dockingType != InfoWindow.InfoWindowDockingType.None)
            {
                // A docked window keeps its left edge pinned to the chart's X.
                info_windowBounds.X = _chart.ClientRectangle.X;
            }
            else if (CurrentMousePosition.X < _chart.ClientRectangle.X + 1 || info_windowBounds.X < _chart.ClientRectangle.X + 1)
            {
                // A free window is kept at least 1 pixel inside the left edge. Only horizontal
                // position is clamped in this case.
                info_windowBounds.X = _chart.ClientRectangle.X + 1;
            }
            else if (CurrentMousePosition.X > _chart.ClientRectangle.Right - contentRect.Width - 1)
            {
                // The right edge is clamped with a 1 pixel margin, so with Right 800 and width
                // 200, X becomes 599.
                info_windowBounds.X = _chart.ClientRectangle.Right - contentRect.Width - 1;
            }

            return dockingType;
        }
    }
}

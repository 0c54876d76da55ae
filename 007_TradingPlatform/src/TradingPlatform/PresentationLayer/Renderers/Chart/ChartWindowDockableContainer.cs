using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.PresentationLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// This class defines a windows' container for standard chart windows with dockable renderers by its sides.
    /// </summary>
    public class ChartWindowDockableContainer : ChartWindowsContainerBase
    {
        /// <summary>
        /// Creates an instance of ChartWindowDockableContainer class.
        /// </summary>
        public ChartWindowDockableContainer()
        {
        }

        /// <summary>
        /// Layouts windows in renderers.
        /// </summary>
        public override void LayoutWindows()
        {
            Rectangle availableClientRectangle = Rectangle;

            LayoutWindows(availableClientRectangle);
        }

        /// <summary>
        /// Layouts windows in renderers in the specified zone.
        /// </summary>
        /// <param name="layoutZone">The zone.</param>
        protected virtual void LayoutWindows(Rectangle layoutZone)
        {
            // Container renderers take their strips first; the main window gets what is left and
            // then docks its own renderers inside it.
            layoutZone = LayoutRenderers(layoutZone, Renderers);

            LayoutMainWindow(mainWindow, layoutZone);

            CallAfterResizeWindows();
        }

        /// <summary>
        /// Layouts the set of rendereres.
        /// </summary>
        /// <param name="layoutZone">The rendering rectangle of the container.</param>
        /// <param name="renderers">The set of renderers to update their rectangles property.</param>
        public static Rectangle LayoutRenderers(Rectangle layoutZone, List<ChartBaseRenderer> renderers)
        {
            // Only dockable renderers take space; the others keep their rectangles.
            foreach (ChartBaseRenderer render in renderers)
            {
                if (render is IChartDockableRenderer drend)
                {
                    layoutZone = LayoutRenderer(layoutZone, drend);
                }
            }

            return (layoutZone);
        }

        /// <summary>
        /// Layouts the specified renderer.
        /// </summary>
        /// <param name="layoutZone">The rendering rectangle of the container.</param>
        /// <param name="dockableRenderer">The renderer to update its rectangles property.</param>
        public static Rectangle LayoutRenderer(Rectangle layoutZone, IChartDockableRenderer dockableRenderer)
        {
            // Top and Bottom use only the height, and Left and Right only the width. The returned
            // zone is what remains for the next renderer and can become negative if the sizes
            // exceed the zone.
            var dockableRendererSize = dockableRenderer.Size;

            switch (dockableRenderer.Docking)
            {
                case DockStyle.Fill:
                    // Fill takes the whole zone but returns it unchanged, so later renderers
                    // overlap it.
                    dockableRenderer.Rectangle = layoutZone;
                    return layoutZone;
                case DockStyle.Top:
                    {
                        dockableRenderer.Rectangle = new Rectangle(layoutZone.X, layoutZone.Y, layoutZone.Width, dockableRendererSize.Height);
                        return (new Rectangle(layoutZone.X, layoutZone.Y + dockableRendererSize.Height, layoutZone.Width, layoutZone.Height - dockableRendererSize.Height));
                    }                   
                case DockStyle.Bottom:
                    {
                        dockableRenderer.Rectangle = new Rectangle(layoutZone.X, layoutZone.Y + layoutZone.Height - dockableRendererSize.Height, layoutZone.Width, dockableRendererSize.Height);
                        return (new Rectangle(layoutZone.X, layoutZone.Y, layoutZone.Width, layoutZone.Height - dockableRendererSize.Height));
                    }
                case DockStyle.Right:
                    {
                        dockableRenderer.Rectangle = new Rectangle(layoutZone.X + layoutZone.Width - dockableRendererSize.Width, layoutZone.Y, dockableRendererSize.Width, layoutZone.Height);
                        return (new Rectangle(layoutZone.X, layoutZone.Y, layoutZone.Width - dockableRendererSize.Width, layoutZone.Height));
                    }                    
                case DockStyle.Left:
                    {
                        dockableRenderer.Rectangle = new Rectangle(layoutZone.X, layoutZone.Y, dockableRendererSize.Width, layoutZone.Height);
                        return (new Rectangle(layoutZone.X + dockableRendererSize.Width, layoutZone.Y, layoutZone.Width - dockableRendererSize.Width, layoutZone.Height));
                    }                    
                case DockStyle.None:
                default:
                    return (layoutZone);
            }
        }

        /// <summary>
        /// Layouts the main chart window.
        /// </summary>
        /// <param name="window">The main chart window.</param>
        /// <param name="layoutZone">The rendering rectangle of the container.</param>
        private void LayoutMainWindow(ChartWindow window, Rectangle layoutZone)
        {
            // The window gets the full zone even though its own docked renderers are carved from
            // it afterwards.
            window.Rectangle = layoutZone;

            foreach (ChartBaseRenderer render in window.Renderers)
            {
                if (render is IChartDockableRenderer drend)
                {
                    layoutZone = LayoutRenderer(layoutZone, drend);
                }
            }
        }

        public override void Draw(Graphics gr, object advParams = null)
        {
            // Vertical scales are resized to their preferred width before drawing, and any change
            // relayouts everything so the next frame uses the new strip width.
            foreach (var renderer in Renderers.OfType<ChartNumberVerticalScaleRenderer>())
            {
                int prefWidth = renderer.GetPreferredWidth(gr, renderer.Window ?? mainWindow);
                Size sz = renderer.Size;

                if (sz.Width != prefWidth)
                {
                    renderer.Size = new Size(prefWidth, sz.Height);
                    LayoutWindows();
                }
            }

            // Scales are recalculated after any relayout so they match the final rectangles.
            mainWindow?.CalcScales();

            base.Draw(gr, advParams);
        }
    }
}

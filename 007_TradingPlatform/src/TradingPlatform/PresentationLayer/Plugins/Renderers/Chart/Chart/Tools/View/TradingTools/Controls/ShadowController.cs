/*
 * Fills a slightly enlarged copy of a plate rectangle as its shadow, and draws nothing while
 * IsVisible is false.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls
{
    using System.Drawing;

    public class ShadowController
    {
        public const int PADDING = 2;
        private bool isVisible = true;

        public bool IsVisible
        {
            get => isVisible;
            set => isVisible = value;
        }

        public void Draw(System.Drawing.Graphics gr, Brush brush, Rectangle rectangle)
        {
            if (!IsVisible)
                return;

            Rectangle shadowRect = GetShadowRect(rectangle);
            gr.FillRectangle(brush, shadowRect);
        }

        static public Rectangle GetShadowRect(Rectangle rectangle)
        {
            Rectangle shadowRect = rectangle;
            // Rectangle is a struct, so only the local copy changes. For example, (10,10,50,20)
            // inflates to (9,9,52,22), and the next line makes its height 23.
            shadowRect.Inflate(1, 1);
            shadowRect.Height++;
            return shadowRect;
        }
    }
}

/*
 * One legend plate: its text, colour, visibility switch and hidden flag, plus the rectangle that
 * the renderer's Draw assigns to it.
 */
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.ForwardCurve
{
    public class ForwardCurvePlatesRendererItem
    {
        private string text;
        private bool visible = true;
        private bool hidden;
        private Color color;

        public string Text { get => text; set => text = value; }

        public bool Hidden { get => hidden; set => hidden = value; }

        public bool Visible { get => visible; set => visible = value; }

        public Color Color { get => color; set => color = value; }

        /// <summary>
        /// A public field rather than a property, so Draw can set X, Y, Width and Height on the
        /// stored struct directly.
        /// </summary>
        public Rectangle ClientRectangle;

        /// <summary>
        /// The close cell is the rightmost 17 px square of the plate: a plate at x 10 with width
        /// 104 has its close cell at x 97.
        /// </summary>
        public Rectangle CloseRectangle => new Rectangle(ClientRectangle.Right - 17, ClientRectangle.Y, 17, 17);
    }
}

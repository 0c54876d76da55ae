/*
 * Describes one label/value row of an info window, identified by a Key fixed at construction.
 * Setting LabelColor or ValueColor also builds a matching SolidBrush, which
 * SimpleInfoWindowRenderer uses when drawing. LabelWidth and ValueWidth are widths the renderer
 * fills in during horizontal layout and reads back while drawing.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.OptionsAnalyserChart
{
    using System.Drawing;

    public class SimpleInfoWindowItem
    {
        private string _key;
        private Color _labelColor;
        private Brush _labelBrush;
        private string _label;
        private Color _valueColor;
        private Brush _valueBrush;
        private string _value;
        /// <summary>
        /// Items start visible; the renderer skips hidden items when it both measures and draws.
        /// </summary>
        private bool _visible = true;

        public string Key
        {
            get => _key;
            private set => _key = value;
        }

        public Color LabelColor
        {
            get => _labelColor;
            set
            {
                _labelColor = value;
                // A new brush is made on every set, so reassigning an unchanged color still
                // allocates; the renderer's ChangeValueColor checks for this first.
                LabelBrush  = new SolidBrush(_labelColor);
            }
        }

        internal Brush LabelBrush
        {
            get => _labelBrush;
            private set => _labelBrush = value;
        }

        public string Label
        {
            get => _label;
            set => _label = value;
        }

        public Color ValueColor
        {
            get => _valueColor;
            set
            {
                _valueColor = value;
                ValueBrush  = new SolidBrush(_valueColor);
            }
        }

        internal Brush ValueBrush
        {
            get => _valueBrush;
            private set => _valueBrush = value;
        }

        public string Value
        {
            get => _value;
            set => _value = value;
        }

        public bool Visible
        {
            get => _visible;
            set => _visible = value;
        }

        /// <summary>
        /// Written and read only by the renderer's horizontal layout; each includes the matching
        /// item padding.
        /// </summary>
        internal int LabelWidth;
        internal int ValueWidth;

        public SimpleInfoWindowItem(string key)
        {
            Key = key;
        }
    }
}

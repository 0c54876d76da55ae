using System.Drawing;
using TradingPlatform.BusinessLayer.DataBinding;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Represents a single table cell in table.
    /// </summary>
    public class TableCell : BindableEntity
    {
        /// <summary>
        /// Display text.
        /// </summary>
        public string FormattedValue;

        /// <summary>
        /// Raw data value.
        /// </summary>
        public object Value;

        /// <summary>
        /// Area where cell is displayed on table.
        /// </summary>
        public Rectangle DisplayRectangle;

        /// <summary>
        /// Text font for cell value display.
        /// </summary>
        private Font font;

        /// <summary>
        /// Text font for cell value display when value is link.
        /// </summary>
        private Font underlinedFont;

        /// <summary>
        /// Visibility of the cell.
        /// </summary>
        public bool Visible = true;

        /// <summary>
        /// Text for readonly cel.        
        /// <para>
        /// True: means that cell is read-only. Changes are not saved.
        /// </para>
        /// </summary>
        public bool ReadOnly = true;

        /// <summary> 
        /// Text for EmptyValue cel.        
        /// <para>
        /// True: means that cell is EmptyValue
        /// </para>
        /// </summary>
        public bool EmptyValue = true;

        /// <summary>
        /// Text format which is applied before draw text in cell.        
        /// </summary>
        public StringFormat contentSF;

        /// <summary>
        /// Last time the color cells were updated (used for fading/flash effects).
        /// </summary>
        public int LastColoring;

        /// <summary>
        /// Background color value
        /// </summary>
        public Color BackColor
        {
            get
            {
                return backColor;
            }

            set
            {
                // A brush is created only when the color really changes. Color.Empty clears the
                // brush to null, so draw code must allow a null BackColorBrush.
                if (backColor == value) return;

                backColor = value;

                if (value == Color.Empty)
                {
                    this.BackColorBrush = null;
                    return;
                }

                this.BackColorBrush = new SolidBrush(value);
            }
        }

        /// <summary>
        /// GDI brush for drawing background.
        /// </summary>
        public SolidBrush BackColorBrush;

        /// <summary>
        /// Foreground color value
        /// </summary>
        [Bindable("foregroundColor")]
        public Color ForeColor
        {
            get { return this.foreColor; }

            set
            {
                // SetValue returns false when the value is unchanged, and then the brush is kept
                // and nothing more happens.
                if (!this.SetValue(ref this.foreColor, value)) return;

                // Color.Empty gives a null brush. Any other color creates a new brush, and the old
                // one is not disposed.
                this.ForeColorBrush = value == Color.Empty ? null : new SolidBrush(value);
            }
        }

        /// <summary>
        /// GDI brush for drawing color.
        /// </summary>
        public SolidBrush ForeColorBrush;

        /// <summary>
        /// Text font for cell value display.
        /// </summary>
        public Font Font
        {
            get
            {
                return this.font;
            }
            set
            {
                this.font = value;
                // The underlined copy is rebuilt on every set, even for the same font, and is null
                // when the font is null. Link text draws with it.
                this.UnderlinedFont = value != null ? new Font(value, FontStyle.Underline) : null;
            }
        }

        /// <summary>
        /// Text font for cell value display when value is link.
        /// </summary>
        public Font UnderlinedFont
        {
            get
            {
                return this.underlinedFont;
            }
            // Only the Font setter assigns this, which keeps it matched to Font.
            private set
            {
                this.underlinedFont = value;
            }
        }

        /// <summary>
        /// Info for in-place editing in quick table.
        /// </summary>
        public TableEditingInfo QuickTableEditingInfo;

        /// <summary>
        /// check if cell value fit in given rectangle
        /// </summary>
        public bool ValueFittedInRectangle = true;

        /// <summary>
        /// Save old color for recover it after coloring occurred
        /// </summary>
        public int ColoringOccured = -1;

        /// <summary>
        /// Tool tip message
        /// </summary>
        public string ToolTip;

        /// <summary>
        /// Background color value
        /// </summary>
        public Color backColor = Color.Empty;

        /// <summary>
        /// Foreground color value
        /// </summary>
        public Color foreColor = Color.Empty;

        /// <summary>
        /// Save old color for recover it after coloring occurred
        /// </summary>
        private Color foreColorRecover = Color.Empty;

        /// <summary>
        /// Save old color for recover it after coloring occurred
        /// </summary>
        private Color backColorRecover = Color.Empty;

        /// <summary>
        /// Save old color for recover it after coloring occurred
        /// </summary>
        public Color ForeColorRecover { get => foreColorRecover; set { this.ForeColor = value; foreColorRecover = value; } }

        /// <summary>
        /// Save old color for recover it after coloring occurred
        /// </summary>
        public Color BackColorRecover { get => backColorRecover; set { this.BackColor = value; backColorRecover = value; } }

        /// <summary>
        /// New cells start read-only, visible, marked as empty values, and with no colors, fonts or
        /// brushes.
        /// </summary>
        public TableCell() { }
    }
}

/*
 * Draws a toolbar button that shows text alone, an image or glyph followed by text, or an image or
 * glyph followed by text on a filled strip (the "suffix"). CalcClientRectangle and Draw both call
 * calcGlyph first to measure the glyph and the text into _glyphSize and textSize, which the width
 * formulas and text helpers then read. Draw picks background and border colors from Enabled, State
 * and Checked, draws a rounded rectangle, and then hands off to DrawContent for the image or glyph
 * and the text. OnThemeChanged refills the color and brush fields from the selected theme
 * according to ColorStyle. It runs in the constructor and on every ColorStyle assignment, so
 * colors set earlier through the setters are overwritten.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    using System.Drawing;
    using TradingPlatform.BusinessLayer.DataBinding;
    using TradingPlatform.PresentationLayer.Plugins;

    public class ToolBarRendererButtonItem : ToolBarRendererImageButtonItem
    {
        /// <summary>
        /// Gap in pixels between the image or glyph and the text; it is also counted in the button
        /// width.
        /// </summary>
        private const int SuffixWidth = 5;
        /// <summary>
        /// Padding added at the right end of the width; in suffix mode it is also the gap between
        /// the image or glyph and the suffix strip.
        /// </summary>
        private const int GlyphRightOffset = 10;
        /// <summary>
        /// Inset of the suffix strip from the top and bottom edges of the client rectangle.
        /// </summary>
        private const int FocusRectangleSize = 1;
        private ToolBarRendererButtonItemContentType _contentType;
        private ToolBarRendererButtonItemColorStyle _colorStyle;
        /// <summary>
        /// These initial colors last only until the constructor calls OnThemeChanged. _colorStyle
        /// is still 0 at that point, so the theme-based branch replaces every one of them.
        /// </summary>
        private Color _backGroundColorNormalState = Color.FromArgb(37, 46, 55);
        private Color _backGroundColorHoverState = Color.FromArgb(37, 46, 55);
        private Color _backGroundColorActiveHoverState = Color.FromArgb(7, 130, 160);
        private Color _backGroundColorActiveState = Color.FromArgb(7, 130, 160);
        private Color _backGroundColorDisabled = Color.FromArgb(28, 38, 47);
        private Color _borderColorNormalState = Color.FromArgb(19, 30, 40);
        private Color _borderColorHoverlState = Color.FromArgb(83, 92, 101);
        private Color _borderColorDisabledState = Color.FromArgb(28, 38, 47);
        private Color _borderColorActiveHoverState = Color.FromArgb(7, 130, 160);
        private Color _borderColorActiveState = Color.FromArgb(110, 222, 250);
        private Color _suffixColor;
        private bool _active;
        private string _text;
        /// <summary>
        /// Keeps the last measured glyph size; calcGlyph leaves it unchanged when Glyph is empty.
        /// </summary>
        private SizeF _glyphSize;
        /// <summary>
        /// Set to Size.Empty when Text is null or empty, so text adds nothing to the width.
        /// </summary>
        protected SizeF textSize;
        private Font _font;
        private Brush _fontBrush = new SolidBrush(Color.White);
        private Brush _fontBrushDisabled = new SolidBrush(Color.White);
        private Brush _fontBrushHovered = new SolidBrush(Color.White);
        private Brush _fontBrushActiveHovered = new SolidBrush(Color.White);
        private Brush _fontBrushActive = new SolidBrush(Color.FromArgb(50, 219, 135));
        /// <summary>
        /// Offsets added to the text rectangle in every text drawing path, after centering bounds
        /// are computed.
        /// </summary>
        private int _textCorrectionX;
        private int _textCorrectionY;
        public ToolBarRendererButtonItemContentType ContentType
        {
            get
            {
                return _contentType;
            }

            set
            {
                _contentType = value;
            }
        }

        public ToolBarRendererButtonItemColorStyle ColorStyle
        {
            get
            {
                return _colorStyle;
            }

            set
            {
                _colorStyle = value;
                // Reapplies theme colors immediately, discarding custom colors assigned before
                // this setter.
                OnThemeChanged();
            }
        }

        public Color BackGroundColorNormalState
        {
            get
            {
                return _backGroundColorNormalState;
            }

            set
            {
                _backGroundColorNormalState = value;
            }
        }

        public Color BackGroundColorHoverState
        {
            get
            {
                return _backGroundColorHoverState;
            }

            set
            {
                _backGroundColorHoverState = value;
            }
        }

        public Color BackGroundColorActiveHoverState
        {
            get
            {
                return _backGroundColorActiveHoverState;
            }

            set
            {
                _backGroundColorActiveHoverState = value;
            }
        }

        public Color BackGroundColorActiveState
        {
            get
            {
                return _backGroundColorActiveState;
            }

            set
            {
                _backGroundColorActiveState = value;
            }
        }

        public Color BackGroundColorDisabled
        {
            get
            {
                return _backGroundColorDisabled;
            }

            set
            {
                _backGroundColorDisabled = value;
            }
        }

        public Color BorderColorNormalState
        {
            get
            {
                return _borderColorNormalState;
            }

            set
            {
                _borderColorNormalState = value;
            }
        }

        public Color BorderColorHoverlState
        {
            get
            {
                return _borderColorHoverlState;
            }

            set
            {
                _borderColorHoverlState = value;
            }
        }

        public Color BorderColorDisabledState
        {
            get
            {
                return _borderColorDisabledState;
            }

            set
            {
                _borderColorDisabledState = value;
            }
        }

        public Color BorderColorActiveHoverState
        {
            get
            {
                return _borderColorActiveHoverState;
            }

            set
            {
                _borderColorActiveHoverState = value;
            }
        }

        public Color BorderColorActiveState
        {
            get
            {
                return _borderColorActiveState;
            }

            // Only OnThemeChanged assigns this color from outside the getter.
            private set
            {
                _borderColorActiveState = value;
            }
        }

        public Color SuffixColor
        {
            get
            {
                return _suffixColor;
            }

            set
            {
                _suffixColor = value;
            }
        }

        public bool Active
        {
            get
            {
                return _active;
            }

            set
            {
                _active = value;
            }
        }

        [Bindable("text")]
        public string Text
        {
            get
            {
                return _text;
            }

            set
            {
                // Goes through SetValue with the name "text", matching the Bindable attribute
                // above.
                SetValue(ref _text, value, null, "text");
            }
        }

        public Font Font
        {
            get
            {
                return _font;
            }

            set
            {
                _font = value;
            }
        }

        protected int CornerRadius = 4;
        public Brush FontBrush
        {
            get
            {
                return _fontBrush;
            }

            set
            {
                _fontBrush = value;
            }
        }

        public Brush FontBrushDisabled
        {
            get
            {
                return _fontBrushDisabled;
            }

            set
            {
                _fontBrushDisabled = value;
            }
        }

        public Brush FontBrushHovered
        {
            get
            {
                return _fontBrushHovered;
            }

            set
            {
                _fontBrushHovered = value;
            }
        }

        public Brush FontBrushActiveHovered
        {
            get
            {
                return _fontBrushActiveHovered;
            }

            set
            {
                _fontBrushActiveHovered = value;
            }
        }

        public Brush FontBrushActive
        {
            get
            {
                return _fontBrushActive;
            }

            set
            {
                _fontBrushActive = value;
            }
        }

        public int TextCorrectionX
        {
            get
            {
                return _textCorrectionX;
            }

            set
            {
                _textCorrectionX = value;
            }
        }

        public int TextCorrectionY
        {
            get
            {
                return _textCorrectionY;
            }

            set
            {
                _textCorrectionY = value;
            }
        }

        public override string Name
        {
            get
            {
                // The item name is its caption, so it is null until Text is assigned.
                return Text;
            }
        }

        public ToolBarRendererButtonItem()
        {
            // The font is set before OnThemeChanged; ColorStyle is still 0 here, so the default
            // theme branch fills all colors and brushes.
            Font = Plugins.Resources.Fonts.UbuntuRegular12;
            OnThemeChanged();
        }

        /// <summary>
        /// Measures first because the widths below depend on textSize and _glyphSize, then lets the
        /// base set the rectangle and overrides only its width. Float sizes are truncated. For
        /// example, text 40.7 wide gives a Text-only width of 40 + 10 = 50. With a 16-wide glyph it
        /// gives 16 + 5 + 40 + 10 = 71 for ImageWithText or ImageWithSuffix.
        /// </summary>
        public override void CalcClientRectangle(int x, int y, Graphics gr)
        {
            calcGlyph(gr);
            base.CalcClientRectangle(x, y, gr);
            if (ContentType == ToolBarRendererButtonItemContentType.Text)
            {
                ClientRectangle.Width = (int)textSize.Width + GlyphRightOffset;
            }
            if (ContentType == ToolBarRendererButtonItemContentType.ImageWithText || ContentType == ToolBarRendererButtonItemContentType.ImageWithSuffix)
            {
                // In glyph mode the measured glyph width is used; otherwise the Image's pixel
                // width is used.
                if (Mode == ToolBarRendererImageButtonItemMode.Glyph)
                {
                    ClientRectangle.Width = (int)_glyphSize.Width + SuffixWidth + (int)textSize.Width + GlyphRightOffset;
                }
                else
                {
                    ClientRectangle.Width = Image.Width + SuffixWidth + (int)textSize.Width + GlyphRightOffset;
                }
            }
        }

        /// <summary>
        /// For every content type except Text, the base class Draw runs first, and then the caption
        /// is drawn over it. Nothing more is drawn when Text is null or empty.
        /// </summary>
        protected virtual void DrawContent(Graphics gr)
        {
            if (ContentType != ToolBarRendererButtonItemContentType.Text)
            {
                base.Draw(gr);
            }
            if (string.IsNullOrEmpty(Text))
            {
                return;
            }
            // Brush precedence is disabled, then clicked (which uses the hovered brush), then
            // Active, then hover, and finally the normal brush.
            Brush brush = FontBrush;
            if (!Enabled)
            {
                brush = FontBrushDisabled;
            }
            else if (State == ToolBarRendererBaseItemState.Clicked)
            {
                brush = FontBrushHovered;
            }
            else if (Active)
            {
                brush = FontBrushActive;
            }
            else if (State == ToolBarRendererBaseItemState.Hover)
            {
                brush = FontBrushHovered;
            }
            // A content type not listed here draws no text.
            switch (ContentType)
            {
                case ToolBarRendererButtonItemContentType.ImageWithText:
                    {
                        drawText(gr, brush);
                        break;
                    }

                case ToolBarRendererButtonItemContentType.ImageWithSuffix:
                    {
                        drawTextWithSuffix(gr, brush);
                        break;
                    }

                case ToolBarRendererButtonItemContentType.Text:
                    {
                        drawText(gr, brush, ClientRectangle);
                        break;
                    }
            }
        }

        /// <summary>
        /// Rectangle is a struct passed by value, so the correction offsets do not change the
        /// caller's rectangle. The text is centered both horizontally and vertically.
        /// </summary>
        private void drawText(Graphics gr, Brush brush, Rectangle textRectangle)
        {
            textRectangle.X += TextCorrectionX;
            textRectangle.Y += TextCorrectionY;
            gr.DrawString(Text, Font, brush, textRectangle, Chart.Utils.StringFormatCenterCenter);
        }

        /// <summary>
        /// Places text after the image or glyph plus SuffixWidth, over the full client height. For
        /// example, with client X 100, width 71 and a 16-wide glyph, the text rectangle starts at
        /// 121 and is 55 wide.
        /// </summary>
        private void drawText(Graphics gr, Brush brush)
        {
            Rectangle tr = new()
            {
                Y = ClientRectangle.Y,
                Height = ClientRectangle.Height
            };
            if (Mode == ToolBarRendererImageButtonItemMode.Glyph)
            {
                tr.X = ClientRectangle.X + SuffixWidth + (int)_glyphSize.Width;
                tr.Width = ClientRectangle.Width - (int)_glyphSize.Width;
            }
            else
            {
                tr.X = ClientRectangle.X + SuffixWidth + Image.Width;
                tr.Width = ClientRectangle.Width - Image.Width;
            }
            drawText(gr, brush, tr);
        }

        /// <summary>
        /// Fills the suffix strip and then draws the text with the same layout as ImageWithText.
        /// The strip starts GlyphRightOffset after the image or glyph, is inset one pixel at the
        /// top and bottom, and stops one pixel short of the right edge. For example, with client X
        /// 100, width 71 and a 16-wide glyph, the strip runs from 126 and is 71 − 16 − 10 − 1 = 44
        /// wide.
        /// </summary>
        private void drawTextWithSuffix(Graphics gr, Brush brush)
        {
            Rectangle tr = new()
            {
                Y = ClientRectangle.Y + FocusRectangleSize,
                Height = ClientRectangle.Height - 2 * FocusRectangleSize
            };
            if (Mode == ToolBarRendererImageButtonItemMode.Glyph)
            {
                tr.X = ClientRectangle.X + (int)_glyphSize.Width + GlyphRightOffset;
                tr.Width = ClientRectangle.Width - (int)_glyphSize.Width - GlyphRightOffset - 1;
            }
            else
            {
                tr.X = ClientRectangle.X + Image.Width + GlyphRightOffset;
                tr.Width = ClientRectangle.Width - Image.Width - GlyphRightOffset - 1;
            }
            gr.FillRectangle(new SolidBrush(SuffixColor), tr);
            drawText(gr, brush);
        }

        /// <summary>
        /// Default or 0 takes every color and brush from the selected theme. Accent uses fixed
        /// colors but leaves BackGroundColorActiveState and BorderColorActiveState as they were.
        /// Any other style changes only SuffixColor, which every style sets from the theme.
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            if (ColorStyle == ToolBarRendererButtonItemColorStyle.Default || ColorStyle == 0)
            {
                BackGroundColorNormalState = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
                BackGroundColorHoverState = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
                BackGroundColorActiveHoverState = Application.Instance.Themes.SelectedTheme.AccentColor;
                BackGroundColorActiveState = Application.Instance.Themes.SelectedTheme.AccentColor;
                // An alpha of 127 gives about half-transparent versions of theme colors for
                // disabled states.
                BackGroundColorDisabled = Color.FromArgb(127, Application.Instance.Themes.SelectedTheme.PrimaryBackColor);
                BorderColorNormalState = Application.Instance.Themes.SelectedTheme.PrimaryBorderColor;
                BorderColorHoverlState = Application.Instance.Themes.SelectedTheme.AccentColor;
                BorderColorDisabledState = Color.FromArgb(127, Application.Instance.Themes.SelectedTheme.PrimaryBorderColor);
                BorderColorActiveHoverState = Application.Instance.Themes.SelectedTheme.AccentHoverColor;
                BorderColorActiveState = Application.Instance.Themes.SelectedTheme.AccentColor;
                FontBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
                FontBrushDisabled = new SolidBrush(Color.FromArgb(127, Application.Instance.Themes.SelectedTheme.PrimaryTextColor));
                FontBrushHovered = new SolidBrush(Application.Instance.Themes.SelectedTheme.ActiveTextColor);
                FontBrushActiveHovered = new SolidBrush(Application.Instance.Themes.SelectedTheme.ActiveTextColor);
                FontBrushActive = new SolidBrush(Application.Instance.Themes.SelectedTheme.ActiveTextColor);
            }
            else if (ColorStyle == ToolBarRendererButtonItemColorStyle.Accent)
            {
                BackGroundColorNormalState = Color.FromArgb(0, 86, 108);
                BackGroundColorHoverState = Color.FromArgb(7, 130, 160);
                BackGroundColorDisabled = Application.Instance.Themes.SelectedTheme.DisabledTextColor;
                BackGroundColorActiveHoverState = Color.FromArgb(7, 130, 160);
                BorderColorNormalState = Color.FromArgb(0, 86, 108);
                BorderColorHoverlState = Color.FromArgb(7, 130, 160);
                BorderColorDisabledState = Application.Instance.Themes.SelectedTheme.DisabledTextColor;
                BorderColorActiveHoverState = Color.FromArgb(7, 130, 160);
                FontBrush = new SolidBrush(Color.White);
                FontBrushDisabled = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryBackColor);
                FontBrushHovered = new SolidBrush(Color.White);
                FontBrushActiveHovered = new SolidBrush(Color.White);
                FontBrushActive = new SolidBrush(Color.FromArgb(50, 219, 135));
            }
            SuffixColor = Application.Instance.Themes.SelectedTheme.MiddleBackColor;
        }

        /// <summary>
        /// Re-measures before drawing, because DrawContent and the glyph and text helpers read the
        /// sizes computed by calcGlyph.
        /// </summary>
        public override void Draw(Graphics gr)
        {
            calcGlyph(gr);
            Color selectedBackgroundColor = BackGroundColorNormalState;
            if (!Enabled)
            {
                selectedBackgroundColor = BackGroundColorDisabled;
            }
            else if (State == ToolBarRendererBaseItemState.Hover && Checked)
            {
                selectedBackgroundColor = BackGroundColorActiveHoverState;
            }
            else if (State == ToolBarRendererBaseItemState.Hover)
            {
                selectedBackgroundColor = BackGroundColorHoverState;
            }
            else if (State == ToolBarRendererBaseItemState.Clicked)
            {
                selectedBackgroundColor = BackGroundColorHoverState;
            }
            else if (Checked)
            {
                selectedBackgroundColor = BackGroundColorActiveState;
            }
            // This runs after the chain above, so a checked item ends with the active-hover
            // background whatever branch was taken, even when it is disabled. The border below
            // still follows the full chain.
            if (Checked)
            {
                selectedBackgroundColor = BackGroundColorActiveHoverState;
            }
            Pen BorderColorNormalStatePen = new Pen(BorderColorNormalState);
            Pen BorderColorHoverlStatePen = new Pen(BorderColorHoverlState);
            Pen BorderColorDisabledStatePen = new Pen(BorderColorDisabledState);
            Pen BorderColorActiveHoverStatePen = new Pen(BorderColorActiveHoverState);
            Pen BorderColorActiveStatePen = new Pen(BorderColorActiveState);
            // Border precedence is the same as the background chain: disabled, then hover with
            // checked, then hover, then clicked, then checked, and finally normal.
            Pen selectedBorderPen = BorderColorNormalStatePen;
            if (!Enabled)
            {
                selectedBorderPen = BorderColorDisabledStatePen;
            }
            else if (State == ToolBarRendererBaseItemState.Hover && Checked)
            {
                selectedBorderPen = BorderColorActiveHoverStatePen;
            }
            else if (State == ToolBarRendererBaseItemState.Hover)
            {
                selectedBorderPen = BorderColorHoverlStatePen;
            }
            else if (State == ToolBarRendererBaseItemState.Clicked)
            {
                selectedBorderPen = BorderColorHoverlStatePen;
            }
            else if (Checked)
            {
                selectedBorderPen = BorderColorActiveStatePen;
            }
            // The outline is shrunk by one pixel in each direction so that the border stroke along
            // the right and bottom edges stays inside ClientRectangle.
            Rectangle rc_1 = ClientRectangle;
            rc_1.Width--;
            rc_1.Height--;
            Chart.BaseChartDrawing.DrawRectangle(gr, rc_1, CornerRadius, Chart.RoundedCorners.All, selectedBackgroundColor, selectedBackgroundColor, Color.Empty, selectedBorderPen);
            DrawContent(gr);
        }

        /// <summary>
        /// Fills the shared measurement fields with the current Font. A cleared Glyph leaves the
        /// old _glyphSize in place, while a cleared Text resets textSize.
        /// </summary>
        private void calcGlyph(Graphics gr)
        {
            if (!string.IsNullOrEmpty(Glyph))
            {
                _glyphSize = gr.MeasureString(Glyph, Font);
            }
            textSize = string.IsNullOrEmpty(Text) ? Size.Empty : gr.MeasureString(Text, Font);
        }

        /// <summary>
        /// Text content passes the call through unchanged. The image content types ignore the given
        /// x and draw at client X + glyph width + SuffixWidth − 3, using the active brush when
        /// Active is set. For example, 100 + 16 + 5 − 3 = 118. Any other content type draws no
        /// glyph.
        /// </summary>
        public override void DrawGlyph(Graphics gr, string glyphToDraw, Font font, Brush brush, int x, int y, StringFormat stringFormat)
        {
            if (ContentType == ToolBarRendererButtonItemContentType.Text)
            {
                base.DrawGlyph(gr, glyphToDraw, font, brush, x, y, stringFormat);
                return;
            }
            if (ContentType == ToolBarRendererButtonItemContentType.ImageWithText || ContentType == ToolBarRendererButtonItemContentType.ImageWithSuffix)
            {
                if (Active)
                {
                    brush = FontBrushActive;
                }
                base.DrawGlyph(gr, glyphToDraw, font, brush, ClientRectangle.X + (int)_glyphSize.Width + SuffixWidth - 3, y, stringFormat);
            }
        }

        /// <summary>
        /// The image content types pin the image to the client rectangle's top-left corner, keeping
        /// the requested size. Any content type other than these and Text draws no image.
        /// </summary>
        public override void DrawImage(Graphics gr, Image imageToDraw, int x, int y, int width, int height)
        {
            if (ContentType == ToolBarRendererButtonItemContentType.Text)
            {
                base.DrawImage(gr, imageToDraw, x, y, width, height);
                return;
            }
            if (ContentType == ToolBarRendererButtonItemContentType.ImageWithText || ContentType == ToolBarRendererButtonItemContentType.ImageWithSuffix)
            {
                base.DrawImage(gr, imageToDraw, ClientRectangle.X, ClientRectangle.Y, width, height);
            }
        }
    }
}

/*
 * Renders a toolbar button either as an image or as a font glyph, chosen by Mode. Each mode picks
 * a state variant (disabled, hover, clicked) and falls back to the normal one when that variant is
 * null. In glyph mode a separate chain picks the brush, and that chain also looks at Checked. The
 * colour setters build the matching brushes, OnThemeChanged (called from the constructor) fills
 * all five glyph colours from the theme, and drawing goes through the virtual DrawImage and
 * DrawGlyph.
 */
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Toolbar;

public class ToolBarRendererImageButtonItem : ToolBarRendererBaseItem
{

    private Image image;

    public Image Image
    {
        get => image;
        set => image = value;
    }

    private Image hoverImage;

    public Image HoverImage
    {
        get => hoverImage;
        set => hoverImage = value;
    }

    private Image clickedImage;

    public Image ClickedImage
    {
        get => clickedImage;
        set => clickedImage = value;
    }

    private Image disabledImage;

    public Image DisabledImage
    {
        get => disabledImage;
        set => disabledImage = value;
    }

    public string Glyph
    {
        get => glyph;
        set => glyph = value;
    }

    private string glyph;

    public string HoverGlyph
    {
        get => hoverGlyph;
        set => hoverGlyph = value;
    }

    private string hoverGlyph;

    public string ClickedGlyph
    {
        get => clickedGlyph;
        set => clickedGlyph = value;
    }

    private string clickedGlyph;

    public string DisabledGlyph
    {
        get => disabledGlyph;
        set => disabledGlyph = value;
    }

    private string disabledGlyph;

    public Font GlyphFont
    {
        get => glyphFont;
        set => glyphFont = value;
    }

    private Font glyphFont = Resources.Fonts.IconsFont16;

    /// <summary>
    /// Writing the public colour fields directly skips the setter, so the brush is not rebuilt;
    /// only the property keeps colour and brush in step.
    /// </summary>
    public Color glyphColor;

    public Color GlyphColor
    {
        get => glyphColor;
        set
        {
            glyphColor = value;
            // An empty colour clears the brush. In Draw that state then falls back to another
            // brush, or, for the normal brush, nothing is drawn.
            if (glyphColor.IsEmpty)
                normalGlyphBrush = null;
            else
                normalGlyphBrush = new SolidBrush(glyphColor);
        }
    }

    private SolidBrush normalGlyphBrush;

    public Color glyphHoverColor;

    public Color GlyphHoverColor
    {
        get => glyphHoverColor;
        set
        {
            glyphHoverColor = value;
            if (glyphHoverColor.IsEmpty)
                hoverGlyphBrush = null;
            else
                hoverGlyphBrush = new SolidBrush(glyphHoverColor);
        }
    }

    private SolidBrush hoverGlyphBrush;
    public Color glyphActivHoverColor;

    public Color GlyphActiveHoverColor
    {
        get => glyphActivHoverColor;
        set
        {
            glyphActivHoverColor = value;
            if (glyphActivHoverColor.IsEmpty)
                activeHoverGlyphBrush = null;
            else
                activeHoverGlyphBrush = new SolidBrush(glyphActivHoverColor);
        }
    }

    private SolidBrush activeHoverGlyphBrush;
    public Color glyphActiveColor;

    public Color GlyphActiveColor
    {
        get => glyphActiveColor;
        set
        {
            glyphActiveColor = value;
            if (glyphActiveColor.IsEmpty)
                activeGlyphBrush = null;
            else
                activeGlyphBrush = new SolidBrush(glyphActiveColor);
        }
    }
    private SolidBrush activeGlyphBrush;

    public Color glyphDisabledColor;

    public Color GlyphDisabledColor
    {
        get => glyphDisabledColor;
        set
        {
            glyphDisabledColor = value;
            if (glyphDisabledColor.IsEmpty)
                disabledGlyphBrush = null;
            else
                disabledGlyphBrush = new SolidBrush(glyphDisabledColor);
        }
    }
    private SolidBrush disabledGlyphBrush;

    public int Width
    {
        get => width;
        set => width = value;
    }

    /// <summary>
    /// Width and Height set the client rectangle size directly and default to 16x16.
    /// </summary>
    private int width = 16;

    public int Height
    {
        get => height;
        set => height = value;
    }

    private int height = 16;

    public bool Checked
    {
        get => isChecked;
        set => isChecked = value;
    }

    private bool isChecked;

    /// <summary>
    /// Image selects the image path; any other value takes the glyph path in Draw.
    /// </summary>
    public ToolBarRendererImageButtonItemMode Mode
    {
        get => mode;
        set => mode = value;
    }

    private ToolBarRendererImageButtonItemMode mode;

    public ToolBarRendererImageButtonItem()
    {
        OnThemeChanged();
    }

    /// <summary>
    /// The size comes only from Width and Height, not from the image or glyph; owners can also set
    /// ClientRectangle directly without calling this.
    /// </summary>
    public override void CalcClientRectangle(int x, int y, Graphics gr)
    {
        ClientRectangle.X = x;
        ClientRectangle.Y = y;
        ClientRectangle.Width = Width;
        ClientRectangle.Height = Height;
    }

    public override void Draw(Graphics gr)
    {
        base.Draw(gr);
        if (Mode == ToolBarRendererImageButtonItemMode.Image)
        {
            Image drawingImage = Image;
            // Priority is disabled, then hover, then clicked, and a variant is used only if it is
            // set; e.g. a disabled button without DisabledImage draws the normal Image.
            if (!Enabled && DisabledImage != null)
                drawingImage = DisabledImage;
            else if (State == ToolBarRendererBaseItemState.Hover && HoverImage != null)
                drawingImage = HoverImage;
            else if (State == ToolBarRendererBaseItemState.Clicked && ClickedImage != null)
                drawingImage = ClickedImage;
            // The image is centred at its own size; e.g. a 16x16 image in a 20x20 rectangle at X =
            // 100 is drawn at X = 100 + 10 - 8 = 102.
            if (drawingImage != null)
                DrawImage(gr, drawingImage, ClientRectangle.X + (ClientRectangle.Width / 2) - (drawingImage.Width / 2), ClientRectangle.Top + (ClientRectangle.Height / 2) - (drawingImage.Height / 2), drawingImage.Width, drawingImage.Height);
        }
        else
        {
            string drawingGlyph = Glyph;
            if (!Enabled && DisabledGlyph != null)
                drawingGlyph = DisabledGlyph;
            else if (State == ToolBarRendererBaseItemState.Hover && HoverGlyph != null)
                drawingGlyph = HoverGlyph;
            else if (State == ToolBarRendererBaseItemState.Clicked && ClickedGlyph != null)
                drawingGlyph = ClickedGlyph;
            Brush glyphBrush = normalGlyphBrush;
            // Brush priority: disabled, checked hover, hover, clicked, then checked; if none
            // applies, the normal brush stays.
            if (!Enabled && disabledGlyphBrush != null)
                glyphBrush = disabledGlyphBrush;
            else if (State == ToolBarRendererBaseItemState.Hover && activeHoverGlyphBrush != null && Checked)
                glyphBrush = activeHoverGlyphBrush;
            else if (State == ToolBarRendererBaseItemState.Hover && hoverGlyphBrush != null)
                glyphBrush = hoverGlyphBrush;
            else if (State == ToolBarRendererBaseItemState.Clicked && activeHoverGlyphBrush != null)
                glyphBrush = hoverGlyphBrush;
            else if (Checked && activeGlyphBrush != null)
                glyphBrush = activeGlyphBrush;
            // Nothing is drawn when the glyph or the brush is null, e.g. when GlyphColor is empty
            // and no state brush applies.
            if (drawingGlyph != null && glyphBrush != null)
            {
                // A new centred StringFormat is made on each draw, and the glyph is anchored at
                // the rectangle's centre point, one pixel lower.
                StringFormat format = new StringFormat();
                format.LineAlignment = StringAlignment.Center;
                format.Alignment = StringAlignment.Center;
                DrawGlyph(gr, drawingGlyph, GlyphFont, glyphBrush, ClientRectangle.X + (ClientRectangle.Width / 2), ClientRectangle.Y + (ClientRectangle.Height / 2) + 1, format);
            }
        }
    }

    /// <summary>
    /// Virtual hooks: overrides receive the image or glyph, brush and position already chosen by
    /// Draw.
    /// </summary>
    public virtual void DrawImage(Graphics gr, Image imageToDraw, int x, int y, int width, int height)
    {
        gr.DrawImage(imageToDraw, x, y, width, height);
    }

    public virtual void DrawGlyph(Graphics gr, string glyphToDraw, Font font, Brush brush, int x, int y, StringFormat stringFormat)
    {
        gr.DrawString(glyphToDraw, font, brush, x, y, stringFormat);
    }

    public override void OnThemeChanged()
    {
        base.OnThemeChanged();
        // Hover, checked-hover and checked all default to ActiveTextColor; owners such as the
        // group panel can set other colours after this runs.
        GlyphColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        GlyphDisabledColor = Application.Instance.Themes.SelectedTheme.DisabledTextColor;
        GlyphHoverColor = Application.Instance.Themes.SelectedTheme.ActiveTextColor;
        GlyphActiveHoverColor = Application.Instance.Themes.SelectedTheme.ActiveTextColor;
        GlyphActiveColor = Application.Instance.Themes.SelectedTheme.ActiveTextColor;
    }
}

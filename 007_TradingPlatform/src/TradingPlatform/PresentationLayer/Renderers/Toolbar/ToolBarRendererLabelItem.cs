/*
 * Draws one line of text centred in its client rectangle with the current fore colour brush.
 * CalcClientRectangle measures the text with the given Graphics and adds 2 pixels, unless a fixed
 * width is requested, and uses a fixed height. Draw skips empty text or a missing font or brush. A
 * theme change on the label itself resets the fore colour to the theme's primary text colour,
 * replacing any colour its owner set.
 */
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Toolbar;

public class ToolBarRendererLabelItem : ToolBarRendererBaseItem
{

    public string Text
    {
        get => text;
        set => text = value;
    }

    private string text;

    public Color ForeColor
    {
        get => foreColor;
        set
        {
            foreColor = value;
            // A new brush is created on every assignment, so Draw always uses the latest colour.
            foreColorBrush = new SolidBrush(foreColor);
        }
    }

    private Color foreColor;

    private SolidBrush foreColorBrush;

    public Font Font
    {
        get => font;
        set => font = value;
    }

    /// <summary>
    /// The constructor replaces this initial font with Resources.Fonts.UbuntuBold8, and owners may
    /// replace it again through Font.
    /// </summary>
    private Font font = new Font(Chars.UbuntuMedium,8, FontStyle.Bold);


    public StringFormat StringFormat
    {
        get => stringFormat;
        set => stringFormat = value;
    }

    private StringFormat stringFormat = new StringFormat()
    {
        LineAlignment = StringAlignment.Center,
        Alignment = StringAlignment.Center
    };

    public int Height
    {
        get => height;
        set => height = value;
    }

    private int height = 16;

    private int calculatedWidth;


    public bool UseFixedWidth
    {
        get => useFixedWidth;
        set => useFixedWidth = value;
    }

    private bool useFixedWidth;

    public int FixedWidth
    {
        get => fixedWidth;
        set => fixedWidth = value;
    }

    private int fixedWidth;

    public ToolBarRendererLabelItem()
    {
        Font = Resources.Fonts.UbuntuBold8;
        OnThemeChanged();
    }

    public override void CalcClientRectangle(int x, int y, Graphics gr)
    {
        ClientRectangle.X = x;
        ClientRectangle.Y = y;
        // The measured width is truncated and padded; e.g. text measuring 41.7 pixels gives 41 + 2
        // = 43. It is computed even when a fixed width is used.
        calculatedWidth = (int)gr.MeasureString(Text, Font).Width + 2;
        ClientRectangle.Width = UseFixedWidth ? FixedWidth : calculatedWidth;
        ClientRectangle.Height = Height;
    }

    public override void Draw(Graphics gr)
    {
        // The text is anchored at the rectangle's centre point with StringFormat, which centres
        // both ways by default, so text wider than a fixed width spills out on both sides.
        if (Font != null && foreColorBrush != null && !string.IsNullOrEmpty(Text))
            gr.DrawString(Text, Font, foreColorBrush,
                ClientRectangle.X + (ClientRectangle.Width / 2),
                ClientRectangle.Y + (ClientRectangle.Height / 2),
                StringFormat);
    }

    public override void OnThemeChanged()
    {
        base.OnThemeChanged();
        ForeColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
    }
}

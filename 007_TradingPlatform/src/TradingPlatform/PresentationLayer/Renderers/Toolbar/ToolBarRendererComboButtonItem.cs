/*
 * Draws a toolbar combo button: the text on the left, moved by the text corrections and kept out
 * of a 20-pixel strip on the right, and a chevron glyph aligned to the far side of the client
 * rectangle. The text and the chevron each choose their own brush from Enabled, State and Checked.
 * OnThemeChanged refreshes the chevron brush and the hover text brush from the selected theme.
 */
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Toolbar;

public class ToolBarRendererComboButtonItem : ToolBarRendererButtonItem
{
    /// <summary>
    /// Width reserved on the right for the chevron; the text rectangle is narrowed by this amount
    /// so the text does not run under the icon.
    /// </summary>
    private const int MAX_CONTENT_WIDTH = 20;

    private const string COMBO_ICON_CHAR = "\uE949";

    private StringFormat stringFormatCenter;
    private Brush comboBoxIconBrush = new SolidBrush(Color.White);

    public Brush ComboBoxIconBrush
    {
        get => comboBoxIconBrush;
        set => comboBoxIconBrush = value;
    }

    public ToolBarRendererComboButtonItem()
    {
        // Despite the field name, text is left-aligned (Near) and only centred vertically; NoWrap
        // keeps long labels on one line.
        stringFormatCenter = new StringFormat
        {
            Alignment = StringAlignment.Near,
            LineAlignment = StringAlignment.Center,
            FormatFlags = StringFormatFlags.NoWrap
        };
    }

    protected override void DrawContent(Graphics gr)
    {
        Rectangle textRect = ClientRectangle;
        textRect.Width -= MAX_CONTENT_WIDTH;
        textRect.X += TextCorrectionX + 5;
        textRect.Y += TextCorrectionY;
        Brush textFontBrush = FontBrush;
        // Order matters: disabled wins over everything, then hover with checked, then hover, then
        // clicked, then checked alone; e.g. a checked item under the mouse gets
        // FontBrushActiveHovered, not FontBrushActive.
        if (!Enabled)
            textFontBrush = FontBrushDisabled;
        else if (State == ToolBarRendererBaseItemState.Hover && Checked)
            textFontBrush = FontBrushActiveHovered;
        else if (State == ToolBarRendererBaseItemState.Hover)
            textFontBrush = FontBrushHovered;
        else if (State == ToolBarRendererBaseItemState.Clicked)
            textFontBrush = FontBrushHovered;
        else if (Checked)
            textFontBrush = FontBrushActive;
        gr.DrawString(Text, Font, textFontBrush, textRect, stringFormatCenter);
        Rectangle iconRect = ClientRectangle;
        iconRect.Y += 1;
        iconRect.X += 5;
        // The chevron keeps the secondary text brush for normal and hover states and switches to
        // FontBrushActive only when clicked or checked.
        Brush iconFontBrush = ComboBoxIconBrush;
        if (!Enabled)
            iconFontBrush = FontBrushDisabled;
        else if (State == ToolBarRendererBaseItemState.Hover && Checked)
            iconFontBrush = ComboBoxIconBrush;
        else if (State == ToolBarRendererBaseItemState.Hover)
            iconFontBrush = ComboBoxIconBrush;
        else if (State == ToolBarRendererBaseItemState.Clicked)
            iconFontBrush = FontBrushActive;
        else if (Checked)
            iconFontBrush = FontBrushActive;
        gr.DrawString(Glyphs.Chevron, Resources.Fonts.IconsFont18, iconFontBrush, iconRect, Renderers.Chart.Utils.StringFormatFarCenter);
    }
    public override void OnThemeChanged()
    {
        base.OnThemeChanged();
        // These run after base.OnThemeChanged, so the accent hover brush replaces any value the
        // base class gives FontBrushHovered.
        ComboBoxIconBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryTextColor);
        FontBrushHovered = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentTextColor);
    }
}

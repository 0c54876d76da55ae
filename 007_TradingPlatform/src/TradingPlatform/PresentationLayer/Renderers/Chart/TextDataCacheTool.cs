/*
 * Holds the state of a one-point text drawing on a chart: its text, font, alignment, text-area
 * brush and pens, and an optional fixed pixel position. The Settings getter turns this state into
 * named setting items, and the setter reads them back by name, raising OnTextChanged when a font
 * or text item arrives. ContextSettings does the same for a shorter list that carries only the
 * base items plus a background color. IsFixed selects the reported drawing type and decides
 * whether ScreenPoints is written out and restored. Construction and theme changes both reset the
 * text-area colors to the theme's secondary back color.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class TextDataCacheTool : DataCacheTool, IFixLocationDrawing
{
    internal const string TextSettingName = "Text";
    internal const string FontSettingName = "chart.drawing.font";
    internal const string AlignmentSettingName = "TextAlignment";
    internal const string TextAreaSettingName = "TextArea";
    internal const string TextColorSettingName = "TextColor";
    internal const string TextValueSettingName = "Text";
    internal const string FixLocationSettingName = "FixLocation";
    internal const string ScreenPointsSettingName = "ScreenPoints";

    /// <summary>
    /// Holds one [x, y] pixel pair per point. InitPoints allocates it, and Settings converts it to
    /// and from doubles only while the drawing is fixed.
    /// </summary>
    private int[][] screenPoints;

    private bool isFixed;

    private string text;

    private SolidBrush backGroundBrush;

    private Pen borderPen;

    private Pen cornerPen;

    private Pen cornerHighlightedPen;

    private NativeAlignment alignment;

    public override DrawingType Type
    {
        get
        {
            // The type follows IsFixed, so applying a TextFixed setting also changes the reported
            // drawing type.
            if (!IsFixed)
            {
                return DrawingType.TEXT;
            }

            return DrawingType.TEXT_FIXED;
        }
    }

    public int[][] ScreenPoints
    {
        get
        {
            return screenPoints;
        }

        set
        {
            screenPoints = value;
        }
    }

    public bool IsFixed
    {
        get
        {
            return isFixed;
        }
        set
        {
            isFixed = value;
        }
    }

    internal string Text
    {
        get
        {
            return text;
        }
        set
        {
            text = value;
        }
    }

    internal SolidBrush BackGroundBrush
    {
        get
        {
            return backGroundBrush;
        }
        set
        {
            backGroundBrush = value;
        }
    }

    internal Pen BorderPen
    {
        get
        {
            return borderPen;
        }
        set
        {
            borderPen = value;
        }
    }

    internal Pen CornerPen
    {
        get
        {
            return cornerPen;
        }
        set
        {
            cornerPen = value;
        }
    }

    internal Pen CornerHighlightedPen
    {
        get
        {
            return cornerHighlightedPen;
        }
        set
        {
            cornerHighlightedPen = value;
        }
    }

    internal NativeAlignment Alignment
    {
        get
        {
            return alignment;
        }

        private set
        {
            alignment = value;
        }
    }

    public event Action OnTextChanged;

    public TextDataCacheTool()
    {
        // InitBlock runs first and InitPoints(1) second, which leaves ScreenPoints as one [0, 0]
        // pair. The font is then rebuilt from the existing Font's family at 16 pixels, so Font
        // must already be set at this point.
        InitBlock();
        InitPoints(1);
        Font = new Font(Font.FontFamily, 16f, GraphicsUnit.Pixel);
        Text = loc._("Text");
        CornerPen = new Pen(Color.FromArgb(112, 112, 112), 2f);
        CornerHighlightedPen = new Pen(Color.FromArgb(180, 180, 180), 2f);
        // The same theme color is passed for both background and border, so the border matches the
        // fill until a TextArea setting changes it.
        SetTextAreaColors(Application.Instance.Themes.SelectedTheme.SecondaryBackColor, Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
        IsFixed = false;
        Alignment = NativeAlignment.Center;
    }

    protected override void InitPoints(int level)
    {
        base.InitPoints(level);
        // The outer length equals level, and every inner array holds two ints, for x and y.
        ScreenPoints = new int[level][];
        for (int i = 0; i < ScreenPoints.Length; i++)
        {
            ScreenPoints[i] = new int[2];
        }
    }

    public override IList<SettingItem> ContextSettings
    {
        get
        {
            IList<SettingItem> contextSettings = base.ContextSettings;
            SettingsHolder settingsHolder = new SettingsHolder(contextSettings);
            // The cast shows that SettingsHolder is a dictionary keyed by item name. This is how
            // the base TextCaption item is found and removed.
            if (((Dictionary<string, SettingItem>)settingsHolder).TryGetValue("TextCaption", out var value))
            {
                contextSettings.Remove(value);
            }

            // The base Color is exposed as BackgroundColor but labelled as the text color, and the
            // setter below writes it back to Color.
            contextSettings.Add(new SettingItemColor("BackgroundColor", Color, 0)
            {
                ColorText = loc._("Text"),
                Text = loc._("Color")
            });
            return contextSettings;
        }
        set
        {
            // The base settings are applied first, so the BackgroundColor value found next
            // overrides whatever the base setter put in Color.
            base.ContextSettings = value;
            SettingsHolder settingsHolder = new SettingsHolder(value);
            if (((Dictionary<string, SettingItem>)settingsHolder).TryGetValue("BackgroundColor", out var value2))
            {
                Color = (Color)value2.Value;
            }

            SettingsChanged();
        }
    }

    public override IList<SettingItem> Settings
    {
        get
        {
            IList<SettingItem> settings = base.Settings;
            SettingItemSeparatorGroup separatorGroup = new SettingItemSeparatorGroup("Text", 0);
            // TextFixed goes out before FixLocation so that the setter can turn fixing on before
            // it reads the position.
            settings.Add(new SettingItemBoolean("TextFixed", IsFixed, 0)
            {
                Text = loc._("Fixed")
            });
            SettingsHolder settingsHolder = new SettingsHolder(settings);
            if (((Dictionary<string, SettingItem>)settingsHolder).TryGetValue("TextCaption", out var value))
            {
                settings.Remove(value);
            }

            settings.Add(new SettingItemBigTextArea("Text", Text, 5)
            {
                Text = loc._("Text"),
                SeparatorGroup = separatorGroup
            });
            settings.Add(new SettingItemFont("chart.drawing.font", Font, 10)
            {
                Text = loc._("Font"),
                SeparatorGroup = separatorGroup
            });
            settings.Add(new SettingItemAlignment("TextAlignment", Alignment, 14)
            {
                Text = loc._("Alignment"),
                SeparatorGroup = separatorGroup
            });
            // In the pair, the first color is the background brush and the second is the border
            // pen. SetTextAreaColors reads them back in the same order.
            settings.Add(new SettingItemPairColor("TextArea", new PairColor(BackGroundBrush.Color, BorderPen.Color, loc._("TextColor"), loc._("Border")), 15)
            {
                Text = loc._("Color"),
                SeparatorGroup = separatorGroup
            });
            settings.Add(new SettingItemColor("BackgroundColor", Color, 20)
            {
                ColorText = loc._("Text"),
                Text = loc._("Color"),
                SeparatorGroup = separatorGroup
            });
            // The position is written out only for fixed drawings. The ints are widened to
            // doubles, so [[120, 45]] becomes [[120.0, 45.0]].
            if (IsFixed && ScreenPoints != null)
            {
                double[][] value2 = ScreenPoints.Select((int[] a) => a.Select(Convert.ToDouble).ToArray()).ToArray();
                settings.Add(new SettingitemPoints("FixLocation", value2, 0)
                {
                    VisibilityMode = VisibilityMode.Drawing
                });
            }

            return settings;
        }
        set
        {
            // The base settings are applied first. Every item below is optional, and an absent
            // item leaves its field unchanged.
            base.Settings = value;
            SettingsHolder settingsHolder = new SettingsHolder(value);
            if (((Dictionary<string, SettingItem>)settingsHolder).TryGetValue("chart.drawing.font", out var value2))
            {
                Font = (Font)value2.Value;
                // A list that holds both a font and a text item raises OnTextChanged twice, once
                // here and once after the text.
                this.OnTextChanged?.Invoke();
            }

            if (((Dictionary<string, SettingItem>)settingsHolder).TryGetValue("TextArea", out var value3))
            {
                PairColor pairColor = (PairColor)value3.Value;
                SetTextAreaColors(pairColor.Color1, pairColor.Color2);
            }

            if (((Dictionary<string, SettingItem>)settingsHolder).TryGetValue("Text", out var value4))
            {
                Text = (string)value4.Value;
                this.OnTextChanged?.Invoke();
            }

            if (((Dictionary<string, SettingItem>)settingsHolder).TryGetValue("BackgroundColor", out var value5))
            {
                Color = (Color)value5.Value;
            }

            if (((Dictionary<string, SettingItem>)settingsHolder).TryGetValue("TextFixed", out var value6))
            {
                IsFixed = (bool)value6.Value;
            }

            // FixLocation is ignored unless IsFixed is true, including when IsFixed was just set
            // from TextFixed in this same list.
            if (IsFixed && ((Dictionary<string, SettingItem>)settingsHolder).TryGetValue("FixLocation", out var value7))
            {
                // The value is taken from a copy of the item. Convert.ToInt32 rounds half to even,
                // so 120.5 becomes 120 and 121.5 becomes 122.
                double[][] array = (double[][])value7.GetCopy().Value;
                ScreenPoints = array.Select((double[] a) => a.Select(Convert.ToInt32).ToArray()).ToArray();
            }

            if (((Dictionary<string, SettingItem>)settingsHolder).TryGetValue("TextAlignment", out var value8))
            {
                Alignment = (NativeAlignment)value8.Value;
            }
        }
    }

    /// <summary>
    /// Each call replaces both objects with new instances built from the given colors. Derived
    /// classes can override how the text area is colored.
    /// </summary>
    internal virtual void SetTextAreaColors(Color backColor, Color borderColor)
    {
        BackGroundBrush = new SolidBrush(backColor);
        BorderPen = new Pen(borderColor);
    }

    /// <summary>
    /// Minimum and maximum are both one, which matches InitPoints(1) in the constructor.
    /// </summary>
    public override int MaxPointsCount => 1;

    public override int MinPointsCount => 1;

    public override void ThemeChanged(bool applyToTable)
    {
        base.ThemeChanged(applyToTable);
        // A theme change resets both text-area colors to the theme color, which replaces any
        // TextArea colors the user chose.
        SetTextAreaColors(Application.Instance.Themes.SelectedTheme.SecondaryBackColor, Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
    }
}

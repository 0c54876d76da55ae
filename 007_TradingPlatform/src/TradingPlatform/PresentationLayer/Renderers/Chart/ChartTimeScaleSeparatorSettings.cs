/*
 * Keeps the look of one kind of time-scale separator: whether it shows, its line pen and its label
 * brushes, plus the dialog items that edit them. Setting line color, width or style rebuilds the
 * pen, and setting a label color rebuilds its brush, so renderers read ready-made drawing objects.
 * Every setting item name is a fixed prefix followed by SettingsKey, which lets several separators
 * read one shared item list without picking up each other's values.
 */
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using Color = System.Drawing.Color;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class ChartTimeScaleSeparatorSettings : ICustomizable, IThemeChanged
{
    public bool Visibility
    {
        get
        {
            return _visibility;
        }
        set
        {
            _visibility = value;
        }
    }
    private bool _visibility;

    /// <summary>
    /// When false, the line and label items are still produced but marked hidden in the dialog; it
    /// starts as true.
    /// </summary>
    public bool Allowed
    {
        get
        {
            return _allowed;
        }
        set
        {
            _allowed = value;
        }
    }
    private bool _allowed = true;

    #region Line data

    public Color LineColor
    {
        get
        {
            return _lineColor;
        }
        set
        {
            _lineColor = value;
            // Rebuilding here keeps LinePen consistent with the color; width and style setters do
            // the same.
            UpdatePen();
        }
    }
    private Color _lineColor;

    public Pen LinePen
    {
        get
        {
            return _linePen;
        }
    }
    /// <summary>
    /// Assigned only in UpdatePen, which replaces the pen as a whole.
    /// </summary>
    private Pen _linePen;

    public int LineWidth
    {
        get
        {
            return _lineWidth;
        }
        set
        {
            _lineWidth = value;
            UpdatePen();
        }
    }
    private int _lineWidth;

    /// <summary>
    /// Creates a pen from the current color and width, then lets Utils.ProcessPen apply the dash
    /// style from SeparatorsStyle cast to LineStyle. In the constructor this runs with
    /// _separatorsStyle already 3 and _lineWidth still 0, because field initializers run before the
    /// constructor body.
    /// </summary>
    private void UpdatePen()
    {
        _linePen = new Pen(_lineColor, _lineWidth);
        _linePen = Utils.ProcessPen(_linePen, (BusinessLayer.LineStyle)SeparatorsStyle);
    }

    /// <summary>
    /// Only the line color follows the theme; the label colors set in the constructor stay as they
    /// are.
    /// </summary>
    public void OnThemeChanged()
    {
        LineColor = Application.Instance.Themes.SelectedTheme.AccentColor;
    }
    #endregion

    #region Label

    public Color LabelBackgroundColor
    {
        get
        {
            return labelBackgroundColor;
        }
        set
        {
            labelBackgroundColor = value;
            // A new brush is made on every set, so LabelBackgroundBrush always matches the color.
            _labelBackgroundBrush = new SolidBrush(labelBackgroundColor);
        }
    }
    private Color labelBackgroundColor
    {
        get
        {
            return _labelBackgroundColor;
        }
        set
        {
            _labelBackgroundColor = value;
        }
    }
    private Color _labelBackgroundColor;

    public SolidBrush LabelBackgroundBrush
    {
        get
        {
            return _labelBackgroundBrush;
        }
    }
    private SolidBrush _labelBackgroundBrush;

    public Color LabelForegroundColor
    {
        get
        {
            return labelForegroundColor;
        }
        set
        {
            labelForegroundColor = value;
            _labelForegroundBrush = new SolidBrush(labelForegroundColor);
        }
    }
    /// <summary>
    /// Writing this public field directly skips the brush rebuild and leaves LabelForegroundBrush
    /// at the previous color; the LabelForegroundColor property keeps them together.
    /// </summary>
    public Color labelForegroundColor;
    private SolidBrush _labelForegroundBrush;

    public SolidBrush LabelForegroundBrush
    {
        get
        {
            return _labelForegroundBrush;
        }
    }

    public bool ShowLabel
    {
        get
        {
            return _showLabel;
        }
        set
        {
            _showLabel = value;
        }
    }
    private bool _showLabel = true;

    public string LabelText
    {
        get
        {
            return _labelText;
        }
        set
        {
            _labelText = value;
        }
    }
    private string _labelText;
    #endregion

    public int SeparatorsStyle
    {
        get
        {
            return separatorsStyle;
        }
        set
        {
            separatorsStyle = value;
            UpdatePen();
        }
    }
    private int separatorsStyle
    {
        get
        {
            return _separatorsStyle;
        }
        set
        {
            _separatorsStyle = value;
        }
    }
    /// <summary>
    /// Starts at 3, so the first pens built by the constructor already carry a style; it is cast to
    /// LineStyle wherever it is used.
    /// </summary>
    private int _separatorsStyle = 3;

    /// <summary>
    /// Set once in the object initializer; each setting item name and the localized group title are
    /// built from it.
    /// </summary>
    public string SettingsKey
    {
        get
        {
            return _settingsKey;
        }
        init
        {
            _settingsKey = value;
        }
    }

    readonly string _settingsKey;

    /// <summary>
    /// Passed as the sort index of this separator's group in the dialog.
    /// </summary>
    public int SettinsGroupSortIndex
    {
        get
        {
            return _settinsGroupSortIndex;
        }
        init
        {
            _settinsGroupSortIndex = value;
        }
    }

    readonly int _settinsGroupSortIndex;

    public IList<SettingItem> Settings
    {
        get
        {
            var separatorsSettings = new List<SettingItem>();

            // ItemsEnabilitySettingName holds the name of the visibility checkbox item added
            // below, linking the group's other items to that checkbox.
            SettingItemSeparatorGroup separatorLineGroup = new SettingItemSeparatorGroup(loc._(SettingsKey), SettinsGroupSortIndex)
            {
                ItemsEnabilitySettingName = StringId.SettingsVisibility + SettingsKey
            };

            separatorsSettings.Add(new SettingItemBoolean(StringId.SettingsVisibility + SettingsKey, Visibility)
            {
                SeparatorGroup = separatorLineGroup,
            });

            // With WithCheckBox false here, the setter ignores this item's Enabled flag when it
            // comes back, so Visibility is taken only from the boolean item.
            separatorsSettings.Add(new SettingItemLineOptions(StringId.SettingsLineOptions + SettingsKey, new BusinessLayer.LineOptions
            {
                Width = LineWidth,
                Color = LineColor,
                LineStyle = (BusinessLayer.LineStyle)SeparatorsStyle,
                WithCheckBox = false // because checkbox already exists
            })
            {
                Text = loc._(StringId.Override),
                SeparatorGroup = separatorLineGroup,
                VisibilityMode = Allowed ? VisibilityMode.Visible : VisibilityMode.Hide
            });

            // Color1 is the label background and Color2 its text color; the item's checkbox state
            // carries ShowLabel.
            separatorsSettings.Add(new SettingItemPairColor(StringId.SettingsShowLabel + SettingsKey, new BusinessLayer.PairColor(LabelBackgroundColor, LabelForegroundColor, StringId.LabelBackColor, StringId.LabelTextColor))
            {
                WithCheckBox = true,
                Checked = ShowLabel,
                Text = loc._(StringId.Label),
                SeparatorGroup = separatorLineGroup,
                VisibilityMode = Allowed ? VisibilityMode.Visible : VisibilityMode.Hide
            });

            return separatorsSettings;
        }
        set
        {
            // Each of the three items is optional; an absent name or an item of another type
            // leaves the current values unchanged.
            var settingsStorage = new SettingsHolder(value);

            if (settingsStorage.TryGetValue(StringId.SettingsVisibility + SettingsKey, out SettingItem item))
            {
                Visibility = item.GetValue<bool>();
            }
            if (settingsStorage.TryGetValue(StringId.SettingsLineOptions + SettingsKey, out var item2))
            {
                if (item2 is SettingItemLineOptions settingItemLineOptions)
                {
                    var lineOptions = settingItemLineOptions.Value as BusinessLayer.LineOptions;
                    // Going through the properties rebuilds the pen three times; only the last
                    // rebuild has all three new values.
                    LineWidth = lineOptions.Width;
                    LineColor = lineOptions.Color;
                    SeparatorsStyle = (int)lineOptions.LineStyle;
                    if (lineOptions.WithCheckBox)
                    {
                        Visibility = lineOptions.Enabled;
                    }
                }
            }
            if (settingsStorage.TryGetValue(StringId.SettingsShowLabel + SettingsKey, out var item3))
            {
                if (item3 is SettingItemPairColor settingItemPairColor)
                {
                    var pairColor = settingItemPairColor.Value as BusinessLayer.PairColor;
                    ShowLabel = settingItemPairColor.Checked;
                    LabelBackgroundColor = pairColor.Color1;
                    LabelForegroundColor = pairColor.Color2;
                }
            }
        }
    }

    public ChartTimeScaleSeparatorSettings()
    {
        LineColor = Application.Instance.Themes.SelectedTheme.AccentColor;
        // Alpha 102 of 255 gives the label background the accent color at 40 percent opacity.
        LabelBackgroundColor = Color.FromArgb(102, Application.Instance.Themes.SelectedTheme.AccentColor);
        LabelForegroundColor = Application.Instance.Themes.SelectedTheme.ActiveTextColor;
    }
}

/*
 * Chooses the pen and brush for a power-trades area from whether its delta is non-negative, and
 * picks the alert sound file for that area the same way. Each color is stored through a property
 * setter that also rebuilds its pen and translucent brush, so the drawing objects always match the
 * current color. The Settings getter exposes the two sound files with enable checkboxes, the alert
 * flag, the up/down color pair and the highlight color, and the setter reads the same items back
 * by name. The constructor sets no colors, so OnThemeChanged or the Settings setter has to run
 * before GetStyle returns pens and brushes.
 */
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.BusinessLayer.Utils.Sounds;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades.ColoringModes;

internal class PowerTradesDeltaColoringMode : IPowerTradesColoringMode, ICustomizable, IThemeChanged
{
    /// <summary>
    /// Alpha applied to every fill brush built by the color setters, while pens keep the color's
    /// own opacity.
    /// </summary>
    private const short highlightTransperancy = 76;

    /// <summary>
    /// Each color field is written only through its property setter, which replaces the pen and
    /// brush together.
    /// </summary>
    private Color upColor;
    private Pen upPen;
    private SolidBrush upBrush;

    private Color downColor;
    private Pen downPen;
    private SolidBrush downBrush;

    private Color highlightColor;
    private Pen highlightPen;
    private SolidBrush highlightBrush;

    private bool allowSendToTelegram;
    private bool allowSoundUpAlert;
    private bool allowSoundDownAlert;

    private string deltaUpSound;
    private string deltaDownSound;

    /// <summary>
    /// Each assignment builds a new pen in the given color and a brush with alpha 76; for example,
    /// opaque red gives a red pen and a brush of ARGB(76, 255, 0, 0).
    /// </summary>
    internal Color UpColor
    {
        get => upColor;
        private set
        {
            upColor = value;
            upPen = new(value);
            upBrush = new(Color.FromArgb(highlightTransperancy, value));
        }
    }

    internal Color DownColor
    {
        get => downColor;
        private set
        {
            downColor = value;
            downPen = new(value);
            downBrush = new(Color.FromArgb(highlightTransperancy, value));
        }
    }

    internal Color HighlightColor
    {
        get => highlightColor;
        private set
        {
            highlightColor = value;
            highlightPen = new(value);
            highlightBrush = new(Color.FromArgb(highlightTransperancy, value));
        }
    }

    public PowerTradesColoringMode ColoringMode
    {
        get => PowerTradesColoringMode.ByDelta;
    }

    /// <summary>
    /// The sounds folder joined with the file name that Sound.Defaults maps to the delta-up key.
    /// </summary>
    private string DefaultDeltaUpSoundPath => Path.Combine(FilesHelper.SoundsFolder, Sound.Defaults[Sound.DeltaUpALert]);

    private string DefaultDeltaDownSoundPath => Path.Combine(FilesHelper.SoundsFolder, Sound.Defaults[Sound.DeltaDownALert]);

    public bool AllowSendToTelegram
    {
        get => allowSendToTelegram;
        private set => allowSendToTelegram = value;
    }

    public bool AllowPlayAlertSound
    {
        // True if either direction's sound is enabled; GetSoundFilePath returns null for a disabled direction.
        get => allowSoundUpAlert || allowSoundDownAlert;
    }

    public string DeltaUpSound
    {
        get => deltaUpSound;
        private set => deltaUpSound = value;
    }

    public string DeltaDownSound
    {
        get => deltaDownSound;
        private set => deltaDownSound = value;
    }

    /// <summary>
    /// Both sound directions start enabled with their default files, and the alert flag starts off.
    /// </summary>
    public PowerTradesDeltaColoringMode()
    {
        AllowSendToTelegram = false;
        allowSoundUpAlert = true;
        allowSoundDownAlert = true;

        DeltaUpSound = DefaultDeltaUpSoundPath;
        DeltaDownSound = DefaultDeltaDownSoundPath;
    }

    #region ICustomizable

    /// <summary>
    /// A new list is built on every read from the current values, and its item names are the keys
    /// the setter looks up.
    /// </summary>
    public IList<SettingItem> Settings
    {
        get =>
        [
            new SettingItemFile(DisplayType.DeltaUpSound_Name, DeltaUpSound, FilterType.SoundFile){
                // Checked carries the enable flag and Value carries the file path, and the setter
                // reads both back.
                Checked = allowSoundUpAlert,
                WithCheckBox = true,
                Text = "Volume Δ up signal".Localized(),
                DefaultFolder = FilesHelper.SoundsFolder
            },
            new SettingItemFile(DisplayType.DeltaDownSound_Name, DeltaDownSound, FilterType.SoundFile){
                Checked = allowSoundDownAlert,
                WithCheckBox = true,
                Text = "Volume Δ down signal".Localized(),
                DefaultFolder = FilesHelper.SoundsFolder
            },
            new SettingItemBoolean(DisplayType.DeltaAlert_Name, AllowSendToTelegram){
                Text = SettingsResources.DeltaAlert.Localized()
            },
            new SettingItemPairColor(
                    DisplayType.DeltaStyle_Name,
                    new(UpColor, DownColor,
                        SettingsResources.StyleLong.Localized(),
                        SettingsResources.StyleShort.Localized()))
                {
                    Text = "Style".Localized()
                },
            new SettingItemColor(DisplayType.HighlightColor_Name, HighlightColor)
            {
                Text = "Highlight color".Localized(), ColorText = "Highlight Text".Localized()
            }
        ];
        set
        {
            // Items are applied in this order: style pair, down color, highlight, up sound, down
            // sound, alert flag. A DownColor_Name item is therefore applied after the pair and
            // replaces the pair's down color.
            value.GetItemByName(DisplayType.DeltaStyle_Name).Cast<SettingItemPairColor>().Execute(x =>
            {
                // Color1 is the up (long) color and Color2 the down (short) color, in the same
                // order the getter builds the pair.
                var value = x.Value as PairColor;
                UpColor = value.Color1;
                DownColor = value.Color2;
            });
            value.GetItemByName(DisplayType.DownColor_Name).Cast<SettingItemColor>().Execute(x => DownColor = (Color)x.Value);
            value.GetItemByName(DisplayType.HighlightColor_Name).Cast<SettingItemColor>()
                .Execute(x => HighlightColor = (Color)x.Value);
            value.GetItemByName(DisplayType.DeltaUpSound_Name).Cast<SettingItemFile>().Execute(x =>
            {
                allowSoundUpAlert = x.Checked;
                DeltaUpSound = (string)x.Value;
            });
            value.GetItemByName(DisplayType.DeltaDownSound_Name).Cast<SettingItemFile>().Execute(x =>
            {
                allowSoundDownAlert = x.Checked;
                DeltaDownSound = (string)x.Value;
            });
            value.GetItemByName(DisplayType.DeltaAlert_Name).Cast<SettingItemBoolean>()
                .Execute(x => AllowSendToTelegram = (bool)x.Value);
        }
    }

    #endregion

    /// <summary>
    /// Selection takes priority over delta. A delta of exactly 0 uses the up style, and an area
    /// with no data falls to the down style.
    /// </summary>
    public (Pen, Brush) GetStyle(PowerTradesArea area)
    {
        if(area.IsSelected)
            return (highlightPen, highlightBrush);
        return area.Data is not null && area.Data.Delta >= 0 ? (upPen, upBrush) : (downPen, downBrush);
    }

    /// <summary>
    /// Colors and the alert flag are left unchanged, and only the sound flags and paths return to
    /// their constructor values.
    /// </summary>
    public void ResetSoundToDefault()
    {
        allowSoundUpAlert = true;
        allowSoundDownAlert = true;

        DeltaUpSound = DefaultDeltaUpSoundPath;
        DeltaDownSound = DefaultDeltaDownSoundPath;
    }

    /// <summary>
    /// Uses the same up/down rule as GetStyle but ignores selection; for example, a delta of -5
    /// with the down sound disabled returns null.
    /// </summary>
    public string GetSoundFilePath(PowerTradesArea area)
    {
        return area.Data != null && area.Data.Delta >= 0 ? (allowSoundUpAlert ? DeltaUpSound : null) : (allowSoundDownAlert ? DeltaDownSound : null);
    }

    #region IThemeChanged Members

    /// <summary>
    /// The buy color maps to up, the sell color to down and the accent text color to highlight, and
    /// each assignment rebuilds its pen and brush.
    /// </summary>
    public void OnThemeChanged()
    {
        UpColor = Application.Instance.Themes.SelectedTheme.BuyColor;
        DownColor = Application.Instance.Themes.SelectedTheme.SellColor;
        HighlightColor = Application.Instance.Themes.SelectedTheme.AccentTextColor;
    }

    #endregion
}

/*
 * Supplies the pen and see-through brush for each power-trades area: a selected area gets the
 * highlight style and every other area the default style. Each color setter rebuilds its pen and
 * fill together, so GetStyle hands out the pair for the current color. The constructor sets no
 * color, so both pairs stay null until OnThemeChanged or the Settings setter runs. Settings passes
 * the alert sound, the Telegram flag and both colors through setting items matched by name.
 */
#nullable disable
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils.Sounds;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades.ColoringModes;
using IOPath = System.IO.Path;

namespace 넎
{
    internal class DefaultColoringMode : IPowerTradesColoringMode, ICustomizable, IThemeChanged
    {
        /// <summary>
        /// Alpha out of 255 for the fills, about 30% opaque. Color.FromArgb(76, c) keeps the red,
        /// green and blue of c, so a fill is a see-through tint of its opaque outline color.
        /// </summary>
        private const short FillAlpha = 76;
        private Color defaultColor;
        private Pen defaultPen;
        private SolidBrush defaultFill;
        private Color highlightColor;
        private Pen highlightPen;
        private Brush highlightFill;
        private bool allowSendToTelegram;
        private bool allowPlayAlertSound;
        private string soundPath;

        /// <summary>
        /// Assigning a color replaces both the pen and the fill with new objects, so the three
        /// fields never drift apart; only Settings and OnThemeChanged assign it.
        /// </summary>
        internal Color DefaultColor
        {
            get => defaultColor;
            private set
            {
                defaultColor = value;
                defaultPen = new Pen(value);
                defaultFill = new SolidBrush(Color.FromArgb(FillAlpha, value));
            }
        }

        internal Color HighlightColor
        {
            get => highlightColor;
            private set
            {
                highlightColor = value;
                highlightPen = new Pen(value);
                highlightFill = new SolidBrush(Color.FromArgb(FillAlpha, value));
            }
        }

        public PowerTradesColoringMode ColoringMode { get => PowerTradesColoringMode.Default; }

        public bool AllowSendToTelegram { get => allowSendToTelegram; private set => allowSendToTelegram = value; }

        /// <summary>
        /// Unlike the other flags this setter is public, so a caller can turn the alert off without
        /// going through Settings.
        /// </summary>
        public bool AllowPlayAlertSound { get => allowPlayAlertSound; set => allowPlayAlertSound = value; }

        public string SoundPath { get => soundPath; private set => soundPath = value; }

        /// <summary>
        /// Recomputed on every read as the sounds folder joined with the file name that
        /// Sound.Defaults holds for the default alert.
        /// </summary>
        private string DefaultSoundPath { get => IOPath.Combine(FilesHelper.SoundsFolder, Sound.Defaults[Sound.DefaultAlert]); }

        public DefaultColoringMode()
        {
            AllowPlayAlertSound = true;
            SoundPath = DefaultSoundPath;
            AllowSendToTelegram = false;
        }

        /// <summary>
        /// A fresh list is built on each read, so editing its items changes nothing until the list
        /// is passed back to the setter. Each item's name is the key the setter looks up.
        /// </summary>
        public IList<SettingItem> Settings
        {
            get
            {
                return new List<SettingItem>()
                {
                    new SettingItemFile(g.qf.냕냦(),
                        SoundPath, g.qf.넌냂())
                    {
                        Checked = AllowPlayAlertSound,
                        WithCheckBox = true,
                        Text = loc._(g.qf.냭냡(), t: g.qf.냕냳()),
                        DefaultFolder = FilesHelper.SoundsFolder
                    },
                    new SettingItemBoolean(g.qf.냕넋(),
                        AllowSendToTelegram)
                    {
                        Text = loc._(g.qf.냕냗(), t: g.qf.냕냳())
                    },
                    new SettingItemColor(g.qf.냕냍(),
                        DefaultColor)
                    {
                        Text = loc._(g.qf.납넆(), t: g.qf.냕냳()),
                        ColorText = loc._(g.qf.넌낡(), t: g.qf.냕냳())
                    },
                    new SettingItemColor(g.qf.냕냉(),
                        HighlightColor)
                    {
                        Text = loc._(g.qf.냕넊(), t: g.qf.냕냳()),
                        ColorText = loc._(g.qf.넌낡(), t: g.qf.냕냳())
                    },
                };
            }
            set
            {
                // An item is applied only when it is present under its name and has the expected
                // type; a missing item leaves the current value unchanged.
                if (value.GetItemByName(g.qf.냕냍()) is SettingItemColor color1)
                {
                    DefaultColor = (Color)color1.Value;
                }

                if (value.GetItemByName(g.qf.냕냉()) is SettingItemColor color2)
                {
                    HighlightColor = (Color)color2.Value;
                }

                // The file item's checkbox sets whether the alert plays, and its value is the
                // sound path.
                if (value.GetItemByName(g.qf.냕냦()) is SettingItemFile file)
                {
                    AllowPlayAlertSound = file.Checked;
                    SoundPath = (string)file.Value;
                }

                if (value.GetItemByName(g.qf.냕넋()) is SettingItemBoolean @bool)
                {
                    AllowSendToTelegram = (bool)@bool.Value;
                }

            }
        }

        public (Pen, Brush) GetStyle(PowerTradesArea area)
        {
            if (area.IsSelected)
            {
                return (highlightPen, highlightFill);
            }

            return (defaultPen, defaultFill);
        }

        /// <summary>
        /// Restores the two sound values the constructor sets and leaves the colors and the
        /// Telegram flag unchanged.
        /// </summary>
        public void ResetSoundToDefault()
        {
            AllowPlayAlertSound = true;
            SoundPath = DefaultSoundPath;
        }

        /// <summary>
        /// The area is not consulted, so every area gets the same path.
        /// </summary>
        public string GetSoundFilePath(PowerTradesArea area)
        {
            return SoundPath;
        }

        /// <summary>
        /// Overwrites any colors chosen in Settings, with the theme's warning color for normal
        /// areas and its accent text color for selected ones.
        /// </summary>
        public void OnThemeChanged()
        {
            DefaultColor = Application.Instance.Themes.SelectedTheme.WarningColor;
            HighlightColor = Application.Instance.Themes.SelectedTheme.AccentTextColor;
        }
    }
}

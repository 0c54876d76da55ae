/*
 * Chooses the pen and see-through brush for each power-trades area in three tiers. A selected area
 * gets the highlight style. An unselected area whose cumulative volume reaches an enabled
 * threshold gets the level style, and every other area gets the default style. Each style's pen
 * and fill are rebuilt whenever its color or level is assigned, so GetStyle only reads objects
 * that are already built. OnThemeChanged replaces every color with the selected theme's colors and
 * keeps the threshold settings.
 */
#nullable disable
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Sounds;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades.ColoringModes;
using IOPath = System.IO.Path;

namespace 넎
{
    internal class FilteredVolumeColoringMode : IPowerTradesColoringMode, ICustomizable, IThemeChanged
    {
        /// <summary>
        /// Fill alpha out of 255, shared by all three styles, so each fill is an outline color at
        /// about 30% opacity.
        /// </summary>
        private const short FillAlpha = 76;
        private Color defaultColor;
        private Pen defaultPen;
        private SolidBrush defaultFill;
        private Color highlightColor;
        private Pen highlightPen;
        private Brush highlightFill;
        /// <summary>
        /// Only the level's left color is drawn; the settings item hides the right color.
        /// </summary>
        private VolumeProfileCustomColoringLevel level1;
        private Pen level1Pen;
        private Brush level1Fill;
        private bool allowSendToTelegram;
        private bool allowPlayAlertSound;
        private string soundPath;
        public PowerTradesColoringMode ColoringMode { get => PowerTradesColoringMode.ByFilteredVolume; }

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

        /// <summary>
        /// The setter reads value.LeftColor at once, so it needs a non-null level; the pen and fill
        /// come from the left color alone.
        /// </summary>
        public VolumeProfileCustomColoringLevel Level1
        {
            get => level1;
            private set
            {
                level1 = value;
                level1Pen = new Pen(value.LeftColor);
                level1Fill = new SolidBrush(Color.FromArgb(FillAlpha, value.LeftColor));
            }
        }

        public bool AllowSendToTelegram { get => allowSendToTelegram; private set => allowSendToTelegram = value; }

        public bool AllowPlayAlertSound { get => allowPlayAlertSound; set => allowPlayAlertSound = value; }

        public string SoundPath { get => soundPath; private set => soundPath = value; }

        private string DefaultSoundPath { get => IOPath.Combine(FilesHelper.SoundsFolder, Sound.Defaults[Sound.FilterAlert]); }

        /// <summary>
        /// The level starts unchecked with a threshold of 0, so the level style stays off until a
        /// user enables it. No default or highlight color is set here, so those pens stay null
        /// until OnThemeChanged or Settings assigns them.
        /// </summary>
        public FilteredVolumeColoringMode()
        {
            Level1 = new VolumeProfileCustomColoringLevel
            {
                LeftColorLabel = loc.key(g.qf.넌낡()),
                IsChecked = false,
                Value = 0d
            };
            AllowSendToTelegram = false;
            AllowPlayAlertSound = true;
            SoundPath = DefaultSoundPath;
        }

        /// <summary>
        /// The item names differ from the default mode's, so the two modes keep separate values.
        /// Each name must match the one its setter branch looks up.
        /// </summary>
        public IList<SettingItem> Settings
        {
            get
            {
                return new List<SettingItem>
                {
                    new SettingItemFile(g.qf.냕냒(),
                        SoundPath, g.qf.넌냂())
                    {
                        Checked = AllowPlayAlertSound,
                        WithCheckBox = true,
                        Text = loc._(g.qf.냭냡(), t: g.qf.냕넇()),
                        DefaultFolder = FilesHelper.SoundsFolder
                    },
                    new SettingItemBoolean(g.qf.냕냾(),
                        AllowSendToTelegram)
                   {
                        Text = loc._(g.qf.냕냗(), t: g.qf.냕넇())
                   },
                    new SettingItemColor(g.qf.냕낖(),
                        DefaultColor)
                    {
                        Text = loc._(g.qf.납넆(), t: g.qf.냕넇()),
                        ColorText = loc._(g.qf.넌낡(), t: g.qf.냕넇())
                    },
                    new SettingItemColor(g.qf.냕넃(),
                        HighlightColor)
                    {
                        Text = loc._(g.qf.냕넊(), t: g.qf.냕넇()),
                        ColorText = loc._(g.qf.넌낡(), t: g.qf.냕넇())
                    },
                    new SettingItemClusterColoringLevel(g.qf.냕냔(),
                        Level1)
                    {
                        WithRightColor = false
                    },
                };
            }
            set
            {
                if (value.GetItemByName(g.qf.냕낖()) is SettingItemColor color1)
                {
                    DefaultColor = (Color)color1.Value;
                }

                if (value.GetItemByName(g.qf.냕넃()) is SettingItemColor color2)
                {
                    HighlightColor = (Color)color2.Value;
                }

                // The whole level is replaced, which rebuilds its pen and fill from the incoming
                // left color.
                if (value.GetItemByName(g.qf.냕냔()) is SettingItemClusterColoringLevel level1)
                {
                    Level1 = level1.Value as VolumeProfileCustomColoringLevel;
                }

                // The file item's checkbox sets whether the alert plays, and its value is the
                // sound path.
                if (value.GetItemByName(g.qf.냕냒()) is SettingItemFile file)
                {
                    AllowPlayAlertSound = file.Checked;
                    SoundPath = (string)file.Value;
                }

                if (value.GetItemByName(g.qf.냕냾()) is SettingItemBoolean @bool)
                {
                    AllowSendToTelegram = (bool)@bool.Value;
                }

            }
        }

        /// <summary>
        /// Selection is tested first, so a selected area is highlighted even when it passes the
        /// volume threshold.
        /// </summary>
        public (Pen, Brush) GetStyle(PowerTradesArea area)
        {
            if (area.IsSelected)
            {
                return (highlightPen, highlightFill);
            }

            // The threshold is inclusive. With Level1.Value at 500, areas with cumulative volume
            // 500 or 650 get the level style, and one at 499 falls through to the default style.
            // An unchecked level is ignored whatever the volume.
            if (Level1.IsChecked && Level1.Value <= area.Data.CumulativeVolume)
            {
                return (level1Pen, level1Fill);
            }

            return (defaultPen, defaultFill);
        }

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

        public void OnThemeChanged()
        {
            DefaultColor = Application.Instance.Themes.SelectedTheme.WarningColor;
            HighlightColor = Application.Instance.Themes.SelectedTheme.AccentTextColor;
            // A new level object is assigned, rather than the old one edited, so that the setter
            // runs and rebuilds the level pen and fill. The checked state, label and threshold
            // carry over, and the left color becomes the theme's buy color.
            Level1 = new VolumeProfileCustomColoringLevel
            {
                IsChecked = Level1.IsChecked,
                LeftColorLabel = Level1.LeftColorLabel,
                Value = Level1.Value,
                LeftColor = Application.Instance.Themes.SelectedTheme.BuyColor
            };
        }
    }
}

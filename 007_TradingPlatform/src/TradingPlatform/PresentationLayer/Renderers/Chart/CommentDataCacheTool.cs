/*
 * Defines the comment drawing, a two-point text tool with a coloured text area. Its colours come
 * from a fixed RGB value at construction and from the theme accent colour on each theme change.
 * SetTextAreaColors turns those colours into a background brush and a border pen. The settings
 * drop the inherited ray-type item and add a font-colour item and a line-options item, and the
 * setter reads the font colour back after the base items.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.String;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class CommentDataCacheTool : TextDataCacheTool
    {
        internal const string FONTCOLOR_SETTING_NAME = "CommentColor";

        internal const string LINEOPTIONS_SETTING_NAME = "Line";

        public override DrawingType Type => DrawingType.Comment;

        /// <summary>
        /// Background and border both start as the line colour, so the text area matches the
        /// stroke.
        /// </summary>
        public CommentDataCacheTool()
        {
            Width = 2;
            Color = Color.FromArgb(7, 130, 160);
            SetTextAreaColors(Color, Color.FromArgb(7, 130, 160));
            InitPoints(2);
        }

        /// <summary>
        /// Each call builds a new brush and a new pen rather than changing the existing ones.
        /// </summary>
        internal override void SetTextAreaColors(Color backgroundColor, Color borderColor)
        {
            BackGroundBrush = new SolidBrush(backgroundColor);
            BorderPen = new Pen(borderColor);
        }

        public override int MinPointsCount => 2;

        public override int MaxPointsCount => 2;

        public override System.Collections.Generic.IList<SettingItem> Settings
        {
            get
            {
                System.Collections.Generic.IList<SettingItem> settings = base.Settings;
                SettingItemSeparatorGroup separatorGroup = new SettingItemSeparatorGroup(SettingGroupName.BEHAVIORS, 0);
                SettingItemSeparatorGroup separatorGroup2 = new SettingItemSeparatorGroup(SettingGroupName.LINES, 20);
                SettingsHolder settingsHolder = new SettingsHolder(settings);
                SettingItem value;
                // Removing this item means comments offer no ray-type choice in the editor.
                if (settingsHolder.TryGetValue("RayType", out value))
                {
                    settings.Remove(value);
                }
                settings.Add(new SettingItemColor(SettingName.FONT_COLOR, FontColor, 20)
                {
                    ColorText = loc._("LBL_FONT", null, "Platform.Drawings"),
                    Text = loc._("LBL_FONT_COLOR", null, "Platform.Drawings"),
                    SeparatorGroup = separatorGroup
                });
                // Line colour, style and width are offered as a single item without an enable
                // checkbox.
                settings.Add(new SettingItemLineOptions(SettingName.LINES, new LineOptions
                {
                    Color = Color,
                    LineStyle = Style,
                    Width = Width,
                    WithCheckBox = false
                }, 30)
                {
                    Text = loc._("LBL_LINE", null, "Platform.Drawings"),
                    SeparatorGroup = separatorGroup2
                });
                return settings;
            }
            set
            {
                base.Settings = value;
                SettingItem value2;
                if (new SettingsHolder(value).TryGetValue(SettingName.FONT_COLOR, out value2))
                {
                    FontColor = (Color)value2.Value;
                }
            }
        }

        /// <summary>
        /// Runs after the base handler, so the accent colour replaces the previous line and
        /// text-area colours, with the background and border set to the same colour.
        /// </summary>
        public override void ThemeChanged(bool applyToTable)
        {
            base.ThemeChanged(applyToTable);
            Color = Application.Instance.Themes.SelectedTheme.AccentColor;
            SetTextAreaColors(Color, Application.Instance.Themes.SelectedTheme.AccentColor);
        }
    }
}

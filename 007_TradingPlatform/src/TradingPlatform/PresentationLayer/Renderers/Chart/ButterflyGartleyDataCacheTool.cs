/*
 * Defines the butterfly drawing, a fillable shape of exactly five points, and adds font and
 * text-colour items to the inherited settings. The getter exposes the font and a colour pair that
 * joins the font colour with the billet colour. The setter applies the base items first, then
 * unpacks the same two names back onto the tool.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.String;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class ButterflyGartleyDataCacheTool : FillableDataCacheTool
    {
        public override DrawingType Type => DrawingType.Butterfly;

        public ButterflyGartleyDataCacheTool()
        {
            InitPoints(5);
        }

        public override int MinPointsCount => 5;

        public override int MaxPointsCount => 5;

        public override System.Collections.Generic.IList<SettingItem> Settings
        {
            get
            {
                System.Collections.Generic.IList<SettingItem> settings = base.Settings;
                settings.Add(new SettingItemFont(SettingName.FONT, Font, 22)
                {
                    Text = loc._("LBL_FONT", null, "Platform.Drawings")
                });
                // One editor item carries both colours: Color1 maps to FontColor and Color2 to
                // BilletColor, the same order the setter reads them back in.
                settings.Add(new SettingItemPairColor(SettingName.FONT_COLOR, new PairColor(FontColor, BilletColor, loc._("LBL_FONT_COLOR", null, "Platform.Drawings"), loc._("LBL_BILLET_COLOR", null, "Platform.Drawings")), 32)
                {
                    Text = loc._("LBL_FILL_COLORS", null, "Platform.Drawings")
                });
                return settings;
            }
            set
            {
                base.Settings = value;
                SettingsHolder settingsHolder = new SettingsHolder(value);
                SettingItem value2;
                if (settingsHolder.TryGetValue(SettingName.FONT, out value2))
                {
                    // These direct casts throw InvalidCastException if the item holds another
                    // type.
                    Font = (System.Drawing.Font)value2.Value;
                }
                if (settingsHolder.TryGetValue(SettingName.FONT_COLOR, out value2))
                {
                    PairColor pairColor = (PairColor)value2.Value;
                    FontColor = pairColor.Color1;
                    BilletColor = pairColor.Color2;
                }
            }
        }
    }
}

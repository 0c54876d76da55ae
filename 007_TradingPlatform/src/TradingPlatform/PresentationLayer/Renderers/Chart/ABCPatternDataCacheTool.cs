/*
 * Describes an ABC pattern chart drawing that always has exactly four anchor points and a billet
 * pinned to the left. Its Settings property adds a font item and a two-color item to the base
 * settings, and writing Settings back copies those two items onto the drawing's font and colors.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System.Collections.Generic;
    using System.Drawing;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Chart;

    public class ABCPatternDataCacheTool : DataCacheTool
    {
        public enum DataFormat
        {
            None,
            Price
        }

        public override DrawingType Type => DrawingType.ABCPattern;

        public DataFormat dataFormat = DataFormat.Price;

        /// <summary>
        /// Min and max are both 4, so the drawing is only ever complete with four points, matching
        /// the four points created in the constructor.
        /// </summary>
        public override int MinPointsCount => 4;
        public override int MaxPointsCount => 4;

        public ABCPatternDataCacheTool()
        {
            this.BilletPosition = DrawingBilletPosition.FixedLeft;
            this.InitPoints(4);
        }
        
        public override IList<SettingItem> Settings
        {
            get
            {
                // The two items below are appended to whatever list the base class returns, so
                // base settings keep their order and come first.
                var settings = base.Settings;
                
                settings.Add(new SettingItemFont(Localization.Strings.FontText, this.Font, 22) { Text = loc._(Localization.Strings.FontText, null, Localization.Strings.FontString) });
                // The pair carries FontColor as Color1 and BilletColor as Color2, and the setter
                // below unpacks them in that same order.
                settings.Add(new SettingItemPairColor(Localization.Strings.BilletColor, new PairColor(this.FontColor, this.BilletColor, loc._(Localization.Strings.BorderColor, null, Localization.Strings.FontString), loc._(Localization.Strings.FillColor, null, Localization.Strings.FontString)), 32) { Text = loc._(Localization.Strings.Color, null, Localization.Strings.FontString) });

                return settings;
            }
            set 
            {
                // Base settings are applied first, then the font and colors are looked up by the
                // same keys the getter used; a missing key leaves that value unchanged.
                base.Settings = value;

                var dictionary = new SettingsHolder(value);

                if (dictionary.TryGetValue(Localization.Strings.FontText, out SettingItem item))
                {
                    // The value must be a Font, or the cast throws InvalidCastException.
                    this.Font = (Font)item.Value;
                }

                if (dictionary.TryGetValue(Localization.Strings.BilletColor, out item))
                {
                    PairColor billetColor = (PairColor)item.Value;
                    this.FontColor = billetColor.Color1;
                    this.BilletColor = billetColor.Color2;
                }
            }
        }
    }
}

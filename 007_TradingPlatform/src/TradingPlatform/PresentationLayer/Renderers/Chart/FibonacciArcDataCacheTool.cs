/*
 * Defines a two-point Fibonacci arc drawing with default levels 38.2, 50 and 61.8. Its Settings
 * getter adds a full-arc toggle, a font, a font and billet color pair, and a label format selector
 * to the base items. The setter reads those keys back into showFullArc, Font, FontColor,
 * BilletColor and dataFormat. The font and color items are enabled only while the format selector
 * holds the option whose value is 1.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class FibonacciArcDataCacheTool : BaseFibonacciDataCacheTool
    {
        public override TradingPlatform.BusinessLayer.Chart.DrawingType Type => TradingPlatform.BusinessLayer.Chart.DrawingType.FibonacciArc;

        /// <summary>
        /// Public flag mirrored by the full-arc boolean item in Settings; InitBlock resets it to
        /// false.
        /// </summary>
        public bool showFullArc;

        public ArcBilletlocation billetLocation = ArcBilletlocation.fixedBot;

        /// <summary>
        /// Selected label format; it stays Percent unless the settings assign another value.
        /// </summary>
        public DataFormat dataFormat = DataFormat.Percent;

        public FibonacciArcDataCacheTool()
        {
            InitPoints(402);
        }

        protected override void InitBlock()
        {
            // Base initialisation runs first; then the arc's three default levels are passed to
            // InitFibLines and the full arc is turned off.
            base.InitBlock();

            InitFibLines(new double[3]
            {
            38.2,
            50.0,
            61.8
            });

            showFullArc = false;
        }


        /// <inheritdoc />
        public override int MaxPointsCount => 2;

        /// <inheritdoc />
        public override int MinPointsCount => 2;

        /// <inheritdoc />
        public override int AdditionalPointsCount => 400;

        /// <inheritdoc />
        public override IList<SettingItem> Settings
        {
            get
            {
                IList<SettingItem> settings = base.Settings;

                // The format options are None and Percent, each labelled with its value's
                // localized description.
                var priceFormat = new List<SelectItem>
                {
                    new SelectItem(loc.@_(DataFormat.None.GetDescription()), (int)DataFormat.None),
                    new SelectItem(loc.@_(DataFormat.Percent.GetDescription()), (int)DataFormat.Percent)
                };
                // Enability relation on the format selector's key, targeting the option whose
                // integer value is 1; First throws if neither option has that value.
                var fibRelation = new SettingItemRelationEnability(g.qf.냮낾(), (object)priceFormat.First((SelectItem a) => (int)a.Value == 1));

                settings.Add(new SettingItemBoolean(g.qf.냮낓(), showFullArc, 1)
                {
                    Text = loc.@_(g.qf.냮낻())
                });

                settings.Add(new SettingItemFont(g.qf.냮냐(), Font, 32)
                {
                    Text = loc.@_(g.qf.낒냵()),
                    Relation = fibRelation
                });

                settings.Add(
                    new SettingItemPairColor(g.qf.낙넏(), new TradingPlatform.BusinessLayer.PairColor(FontColor, BilletColor, loc.@_(g.qf.냔()), loc.@_(g.qf.냦())), 33)
                    {
                        Text = loc.@_(g.qf.낣냆()),
                        Relation = fibRelation
                    });
                // The selector's current item is the option that matches dataFormat.
                settings.Add(
                    new SettingItemSelectorLocalized(g.qf.냮낾(), priceFormat.GetItemByValue((int)dataFormat), priceFormat, 5)
                    {
                        Text = loc.@_(g.qf.낗냣())
                    });

                return settings;
            }
            set
            {
                // Base items are applied first, and each key here is read only when present. The
                // casts are unchecked, so a value of the wrong type throws.
                base.Settings = value;
                Dictionary<string, SettingItem> settingsDict = new Dictionary<string, SettingItem>(new SettingsHolder(value));
                if (settingsDict.TryGetValue(g.qf.냮낓(), out var arcSetting))
                {
                    showFullArc = (bool)arcSetting.Value;
                }

                if (settingsDict.TryGetValue(g.qf.냮냐(), out var font))
                {
                    Font = (System.Drawing.Font)font.Value;
                }

                // Color1 becomes FontColor and Color2 becomes BilletColor, matching the order in
                // which the getter builds the pair.
                if (settingsDict.TryGetValue(g.qf.낙넏(), out var color))
                {
                    TradingPlatform.BusinessLayer.PairColor pairColors = (TradingPlatform.BusinessLayer.PairColor)color.Value;
                    FontColor = pairColors.Color1;
                    BilletColor = pairColors.Color2;
                }
                // The selector's value is a SelectItem whose integer value is cast back to
                // DataFormat.
                if (settingsDict.TryGetValue(g.qf.냮낾(), out var format))
                {
                    dataFormat = (DataFormat)((SelectItem)format.Value).Value;
                }
            }
        }

    }
}

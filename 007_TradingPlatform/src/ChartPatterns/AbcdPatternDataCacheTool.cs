/*
 * Defines a fillable chart drawing with exactly four anchor points, each with a text label, and
 * adds font and font/background colour options to the inherited settings. The constructor
 * allocates the points and fills the label table. The Settings getter appends two items to the
 * base list. The setter hands the list to the base class first, then copies back only the items it
 * finds by name.
 */
namespace ChartPatterns
{
    using System.Collections.Generic;
    using System.Drawing;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Chart;
    using TradingPlatform.PresentationLayer.Renderers.Chart;
    using g;
    using System;

    internal class AbcdPatternDataCacheTool : FillableDataCacheTool
    {
        public override DrawingType Type
        {
            get
            {
                return DrawingType.AbcdPattern;
            }
        }

        public AbcdPatternDataCacheTool()
        {
            // The literal 4 must stay equal to PointsCount, because MinPointsCount and
            // MaxPointsCount both return that constant.
            InitPoints(4);
            pointLabels = new()
            {
                [0] = qf.낙넂(),
                [1] = qf.낙냏(),
                [2] = qf.낭낱(),
                [3] = qf.냭낢()
            };
        }

        public override int MinPointsCount
        {
            get
            {
                return PointsCount;
            }
        }

        public override int MaxPointsCount
        {
            get
            {
                return PointsCount;
            }
        }
        /// <summary>
        /// Maps a point index to its display label; indices 0 to 3 are filled by the constructor.
        /// </summary>
        Dictionary<int, string> pointLabels;

        /// <summary>
        /// Falls back to the index's own digits when no label is stored, so GetPointLabel(5)
        /// returns "5".
        /// </summary>
        internal string GetPointLabel(int a)
        {
            if (pointLabels.ContainsKey(a))
            {
                return pointLabels[a];
            }

            return a.ToString();
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                // The two items below are appended to whatever list the base returns, and the
                // setter reads them back under the same keys.
                var settings = base.Settings;
                settings.Add(new SettingItemFont(qf.낙낹(), Font, 5) { Text = loc._(qf.낒냵(), null, qf.냴낟()) });
                settings.Add(new SettingItemPairColor(qf.낙넏(), new(FontColor, BilletColor, loc._(qf.냔(), null, qf.냴낟()), loc._(qf.냦(), null, qf.냴낟())), 5) { Text = loc._(qf.낣냆(), null, qf.냴낟()) });

                return settings;
            }
            set
            {
                base.Settings = value;

                // A missing item, or one of another type, leaves the current Font unchanged.
                if (value.GetItemByName(qf.낙낹()) is SettingItemFont s)
                {
                    Font = (Font)s.Value;
                }

                if (value.GetItemByName(qf.낙넏()) is SettingItemPairColor s1)
                {
                    // The pair splits back into its parts: Color1 becomes FontColor and Color2
                    // becomes BilletColor.
                    var value1 = (PairColor)s1.Value;
                    FontColor = value1.Color1;
                    BilletColor = value1.Color2;
                }
            }
        }

        protected const int PointsCount = 4;
    }
}

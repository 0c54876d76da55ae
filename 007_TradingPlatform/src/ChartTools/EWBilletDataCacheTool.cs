/*
 * Defines a six-point chart drawing whose points get text labels chosen by a format type.
 * PointLabels maps each format value to labels for indices 0 to 5, and GetPointLabel reads that
 * table for the current EWBilletFormatType. The Settings getter exposes the format selector, the
 * font, the font and billet colors with a show-billets checkbox, and a checkbox on the base line
 * options. The setter reads the same keys back into the tool's fields.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;

namespace ChartTools
{
    internal class EWBilletDataCacheTool : TradingPlatform.PresentationLayer.Renderers.Chart.DataCacheTool
    {
        /// <summary>
        /// Both flags start true in the constructor and are later taken from the checkboxes of the
        /// pair-color item and the line options.
        /// </summary>
        private bool showBillets;
        private bool showLine;
        private 너.너낪 billetFormatType;

        /// <summary>
        /// Static lookup shared by all instances, with one inner table per format value. Each table
        /// holds labels for point indices 0 to 5, matching the six points set up in the
        /// constructor. For index 0, the formats alternate between two shared accessors.
        /// </summary>
        private static System.Collections.Generic.Dictionary<너.너낪, System.Collections.Generic.Dictionary<int, string>> PointLabels = new System.Collections.Generic.Dictionary<너.너낪, System.Collections.Generic.Dictionary<int, string>>
        {
            [너.너낪.낒낣넎] = new System.Collections.Generic.Dictionary<int, string>
            {
                [0] = g.qf.너냲(),
                [1] = g.qf.낙내(),
                [2] = g.qf.낙낯(),
                [3] = g.qf.낙낪(),
                [4] = g.qf.낙낱(),
                [5] = g.qf.낙냓(),
            },
            [너.너낪.낒낣냤] = new System.Collections.Generic.Dictionary<int, string>
            {
                [0] = g.qf.낙냷(),
                [1] = g.qf.낙냌(),
                [2] = g.qf.낙냊(),
                [3] = g.qf.낙냛(),
                [4] = g.qf.낙낧(),
                [5] = g.qf.낙냲(),
            },
            [너.너낪.낒낣냡] = new System.Collections.Generic.Dictionary<int, string>
            {
                [0] = g.qf.너냲(),
                [1] = g.qf.낙넂(),
                [2] = g.qf.낙냏(),
                [3] = g.qf.낭낱(),
                [4] = g.qf.냭낢(),
                [5] = g.qf.낙널(),
            },
            [너.너낪.낒낣낙] = new System.Collections.Generic.Dictionary<int, string>
            {
                [0] = g.qf.낙냷(),
                [1] = g.qf.낙냢(),
                [2] = g.qf.낙냙(),
                [3] = g.qf.낙넅(),
                [4] = g.qf.낙냑(),
                [5] = g.qf.낙나(),
            },
            [너.너낪.낒낣낗] = new System.Collections.Generic.Dictionary<int, string>
            {
                [0] = g.qf.너냲(),
                [1] = g.qf.낙넍(),
                [2] = g.qf.낙냅(),
                [3] = g.qf.낙낞(),
                [4] = g.qf.낙낮(),
                [5] = g.qf.냭낡(),
            },
            [너.너낪.낒낣냕] = new System.Collections.Generic.Dictionary<int, string>
            {
                [0] = g.qf.낙냷(),
                [1] = g.qf.낗낿(),
                [2] = g.qf.낗낒(),
                [3] = g.qf.낗낭(),
                [4] = g.qf.낗넌(),
                [5] = g.qf.낗냶(),
            }
        };

        /// <inheritdoc />
        public override TradingPlatform.BusinessLayer.Chart.DrawingType Type => TradingPlatform.BusinessLayer.Chart.DrawingType.EWBillet;

        internal bool ShowBillets { get => showBillets; private set => showBillets = value; }
        internal bool ShowLine { get => showLine; private set => showLine = value; }
        internal 너.너낪 EWBilletFormatType { get => billetFormatType; private set => billetFormatType = value; }

        /// <summary>
        /// Six points are set up, and billets and the line are both shown by default.
        /// </summary>
        public EWBilletDataCacheTool()
        {
            InitPoints(6);

            ShowBillets = true;
            ShowLine = true;
        }

        /// <inheritdoc />
        public override IList<TradingPlatform.BusinessLayer.SettingItem> Settings
        {
            get
            {
                // Base items come first; the three added items use the same keys the setter reads,
                // so their values round-trip.
                IList<TradingPlatform.BusinessLayer.SettingItem> settings = base.Settings;


                // The selector's current item carries the integer of EWBilletFormatType. There is
                // one option for each format that has a table in PointLabels.
                settings.Add(new SettingItemSelectorLocalized(
                    g.qf.낙냫(),
                    new SelectItem(g.qf.냐(), (int)EWBilletFormatType),
                    new List<SelectItem>
                    {
                    new SelectItem(g.qf.낙넀(), (int)너.너낪.낒낣넎),
                    new SelectItem(g.qf.낙냹(), (int)너.너낪.낒낣냤),
                    new SelectItem(g.qf.낙넉(), (int)너.너낪.낒낣냡),
                    new SelectItem(g.qf.낙낥(), (int)너.너낪.낒낣낙),
                    new SelectItem(g.qf.낙낼(), (int)너.너낪.낒낣낗),
                    new SelectItem(g.qf.낙냥(), (int)너.너낪.낒낣냕)
                    },
                    2)
                {
                    Text = loc.@_(g.qf.낙냽())
                });

                settings.Add(new SettingItemFont(g.qf.낙낹(), Font, 2)
                {
                    Text = loc.@_(g.qf.낒냵())
                });

                // Color1 holds FontColor and Color2 holds BilletColor, and the checkbox reflects
                // ShowBillets; the setter reads them back in the same order.
                settings.Add(new SettingItemPairColor(g.qf.낙넏(), new PairColor(FontColor, BilletColor, loc.@_(g.qf.냔()), loc.@_(g.qf.냦())), 2)
                {
                    Text = loc.@_(g.qf.낣냆()),
                    WithCheckBox = true,
                    Checked = ShowBillets
                });

                // The line options object from the base list gets a checkbox whose state mirrors
                // ShowLine. If the item is absent or holds another type, nothing is changed.
                LineOptions lineOptions = settings.GetItemByName(g.qf.낭넆())?.Value as LineOptions;

                if (lineOptions != null)
                {
                    lineOptions.WithCheckBox = true;
                    lineOptions.Enabled = ShowLine;
                }

                return settings;
            }
            set
            {
                // The base applies its own items first. The remaining keys are then read from a
                // name-keyed copy, and a key that is not present leaves its field as it was.
                base.Settings = value;
                Dictionary<string, TradingPlatform.BusinessLayer.SettingItem> settingsDict = new Dictionary<string, TradingPlatform.BusinessLayer.SettingItem>(new SettingsHolder(value));

                
                if (settingsDict.TryGetValue(g.qf.낙냫(), out var formatType)
                    && formatType?.Value is SelectItem selectItem)
                {
                    EWBilletFormatType = (너.너낪)selectItem.Value;
                }

                // There is no type check here: the value must be a Font, or the cast throws
                // InvalidCastException.
                if (settingsDict.TryGetValue(g.qf.낙낹(), out var font))
                {
                    Font = (System.Drawing.Font)font.Value;
                }

                // Only a SettingItemPairColor is accepted; its checkbox sets ShowBillets.
                if (settingsDict.TryGetValue(g.qf.낙넏(), out var color)
                    && color is SettingItemPairColor pairColor)
                {
                    TradingPlatform.BusinessLayer.PairColor pairColors = (PairColor)pairColor.Value;
                    FontColor = pairColors.Color1;
                    BilletColor = pairColors.Color2;

                    ShowBillets = pairColor.Checked;
                }

                if (settingsDict.TryGetValue(g.qf.낭넆(), out var width)
                    && width.Value is LineOptions lineOptions)
                {
                    ShowLine = lineOptions.Enabled;
                }
            }
        }

        /// <summary>
        /// Looks up pointIndex in the current format's table. An unknown format or an index outside
        /// 0 to 5 falls back to the index as a string, so index 6 yields "6".
        /// </summary>
        internal string GetPointLabel(int pointIndex)
        {
            if (PointLabels.TryGetValue(EWBilletFormatType, out var pair))
            {
                if (pair.TryGetValue(pointIndex, out var result))
                {
                    return result;
                }
            }

            return pointIndex.ToString();
        }
    }
}

/*
 * Chart drawing tool for Fibonacci time expansion, anchored by two points, with levels given as
 * percentages from 61.8 to 685.4 and labels shown in absolute or percent form. The Settings getter
 * builds the label font, colour and position items plus a label format selector, and links the
 * first three to that selector's Percent item. The setter reads each one back by key and leaves
 * the current value whenever a key is absent.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class FibonacciTimeExpansionDataCacheTool : BaseFibonacciDataCacheTool
    {
        public override DrawingType Type { get { return DrawingType.FibonacciTimeExpansion; } }

        /// <summary>
        /// Label format, Percent by default. The Settings round trip carries it under the Style
        /// key.
        /// </summary>
        public DataFormat dataFormat = DataFormat.Percent;

        public FibonacciTimeExpansionDataCacheTool() : base()
        {
            // Labels start pinned to the right border.
            BilletPosition = DrawingBilletPosition.FixedRight;
            InitPoints(2);
        }
        
        /// <summary>
        /// Adds the level set after the base initialisation. The values are in percent, so 61.8
        /// corresponds to the 0.618 ratio.
        /// </summary>
        protected override void InitBlock()
        {
            base.InitBlock();
            InitFibLines(new double[] { 61.8, 100.0, 161.8, 261.8, 423.6, 685.4 });
        }

        public override int MaxPointsCount { get { return 2; } }
        public override int MinPointsCount { get { return 2; } }

        public override IList<SettingItem> Settings
        {
            get
            {
                IList<SettingItem> result = base.Settings;

                var dataFormatItems = new List<SelectItem>
                {
                    new SelectItem(DrawingResources.Absolute, (int)DataFormat.Absolute),
                    new SelectItem(DrawingResources.Percent, (int)DataFormat.Percent),
                };

                // The relation is keyed to the Style selector and its Percent item. It is attached
                // to the font, colour and label position items but not to the format selector
                // itself.
                var relation = new SettingItemRelationEnability(DrawingResources.Style, dataFormatItems.First(x => (int)x.Value == (int)DataFormat.Percent));

                result.Add(new SettingItemFont(DrawingResources.Font, Font, 32) { Text = ResourceLoader.Get("Text"), Relation = relation });
                result.Add(new SettingItemPairColor(DrawingResources.Colors, new PairColor(FontColor, BilletColor, ResourceLoader.Get("Color"), ResourceLoader.Get("BackgroundColor")), 33) { Text = ResourceLoader.Get("Colors"), Relation = relation });

                var billetPositionItems = new List<SelectItem>() {
                    new SelectItem(DrawingResources.LeftBorder, (int)DrawingBilletPosition.FixedLeft),
                    new SelectItem(DrawingResources.Right, (int)DrawingBilletPosition.FixedRight),
                    new SelectItem(DrawingResources.Levels, (int)DrawingBilletPosition.Level),
                    new SelectItem(DrawingResources.Auto, (int)DrawingBilletPosition.Auto)
                };

                // The current item is looked up by the stored enum cast to int, which matches the
                // values used to build the option lists.
                result.Add(new SettingItemSelectorLocalized(DrawingResources.XPosition, billetPositionItems.GetItemByValue((int)BilletPosition), billetPositionItems, 31) { Text = ResourceLoader.Get("Label"), Relation = relation });
                result.Add(new SettingItemSelectorLocalized(DrawingResources.Style, dataFormatItems.GetItemByValue((int)dataFormat), dataFormatItems, 29) { Text = ResourceLoader.Get("LabelFormat") });

                return result;
            }
            set
            {
                base.Settings = value;
                var items = new SettingsHolder(value);

                if (items.TryGetValue(DrawingResources.Font, out var item))
                {
                    Font = (Font)item.Value;
                }

                if (items.TryGetValue(DrawingResources.Colors, out item))
                {
                    var color = (PairColor)item.Value;

                    FontColor = color.Color1;
                    BilletColor = color.Color2;
                }

                if (items.TryGetValue(DrawingResources.XPosition, out item))
                {
                    // The selected item's Value holds the enum as an int, as stored in the option
                    // lists, and is cast back to the enum here.
                    BilletPosition = (DrawingBilletPosition)((SelectItem)item.Value).Value;
                }

                if (items.TryGetValue(DrawingResources.Style, out item))
                {
                    dataFormat = (DataFormat)((SelectItem)item.Value).Value;
                }
            }
        }
    }
}

/*
 * Defines a one-point vertical line drawing with a label, positioned by its X coordinate only. It
 * adds three boolean options to the inherited settings: entire chart area, time marker and day of
 * week. The setter reads these back by the same keys, and they are the only way the private flags
 * change. Setting Color also rebuilds the brush used to draw the line. LastValue gets its own
 * localized label name, and every other label format uses the base class's name.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System.Collections.Generic;
    using System.Drawing;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Chart;
    using g;

    public class VerticalLineDataCacheTool : LabelBasedLineDataCacheTool, IEntireChartArea
    {
        public override DrawingType Type
        {
            get
            {
                return DrawingType.VerticalLine;
            }
        }

        VerticalLineToolBilletLocation verticalBilletLocation;

        /// <summary>
        /// Set only by the constructor, which fixes it at BottomRight.
        /// </summary>
        public VerticalLineToolBilletLocation VerticalBilletLocaliton
        {
            get
            {
                return verticalBilletLocation;
            }
            private set
            {
                 verticalBilletLocation = value;
            }
        }

        bool isEntireChartArea;

        public bool IsEntireChartArea
        {
            get
            {
                return isEntireChartArea;
            }
            private set
            {
                 isEntireChartArea = value;
            }
        }

        bool showTimeMarker;

        public bool ShowTimeMarker
        {
            get
            {
                return showTimeMarker;
            }
            private set
            {
                 showTimeMarker = value;
            }
        }

        bool showTheDayOfWeek;

        public bool ShowTheDayOfWeek
        {
            get
            {
                return showTheDayOfWeek;
            }
            private set
            {
                 showTheDayOfWeek = value;
            }
        }

        public override Color Color
        {
            get
            {
                return base.Color;
            }
            set
            {
                base.Color = value;
                // A new brush is built on each colour change so LineSolidBrush always matches
                // Color; it has no value until Color is first assigned.
                LineSolidBrush = new(value);
            }
        }

        SolidBrush lineSolidBrush;

        internal SolidBrush LineSolidBrush
        {
            get
            {
                return lineSolidBrush;
            }
            private set
            {
                 lineSolidBrush = value;
            }
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;

                // Price selection is turned off for the point item, because the line is placed by
                // its X value only, matching SelectionMode.X in InitBlock.
                if (settings.GetItemByName(qf.낣낯()) is SettingitemPoints s)
                {
                    s.EnablePriceSelection = false;
                }

                settings.Add(new SettingItemBoolean(qf.냴냆(), IsEntireChartArea) { Text = loc._(qf.냴냘(), null, qf.냴날()) });
                settings.Add(new SettingItemBoolean(qf.냴남(), ShowTimeMarker) { Text = loc._(qf.냴낺(), null, qf.냴날()) });
                settings.Add(new SettingItemBoolean(qf.냬냀(), ShowTheDayOfWeek) { Text = loc._(qf.냬냞(), null, qf.냴날()) });

                return settings;
            }
            set
            {
                base.Settings = value;

                // Each key is looked up on its own; an absent key keeps the current flag value,
                // and a value that is not a bool makes the cast throw.
                var settingsHolder = new SettingsHolder(value);

                if (settingsHolder.TryGetValue(qf.냴냆(), out SettingItem val))
                {
                    IsEntireChartArea = (bool)val.Value;
                }

                if (settingsHolder.TryGetValue(qf.냴남(), out val))
                {
                    ShowTimeMarker = (bool)val.Value;
                }

                if (settingsHolder.TryGetValue(qf.냬냀(), out val))
                {
                    ShowTheDayOfWeek = (bool)val.Value;
                }
            }
        }

        public VerticalLineDataCacheTool() : base()
        {
            // Default look: label shown, text drawn vertically at bottom left, and the billet at
            // bottom right.
            VerticalBilletLocaliton = VerticalLineToolBilletLocation.BottomRight;

            ShowLabel = true;
            LabelRotation = LineLabelRotation.Vertical;
            LabelAlignment = LineLabelPosition.BottomLeft;

            InitPoints(1);
        }

        protected override void InitBlock()
        {
            base.InitBlock();
            // Runs after base.InitBlock so this X-only selection mode replaces whatever the base
            // set.
            SelectionMode = DrawingSelectionMode.X;
        }

        public override int MinPointsCount
        {
            get
            {
                return 1;
            }
        }

        public override int MaxPointsCount
        {
            get
            {
                return 1;
            }
        }

        protected override string GetLocalizedFormatName(LineLabelDataFormat format)
        {
            string name;

            switch (format)
            {
                case LineLabelDataFormat.LastValue:
                    {
                        name = loc._(qf.냴낚(), null, qf.냴날());
                        break;
                    }
                default:
                    {
                        name = base.GetLocalizedFormatName(format);
                        break;
                    }
            }

            return name;
        }
    }
}

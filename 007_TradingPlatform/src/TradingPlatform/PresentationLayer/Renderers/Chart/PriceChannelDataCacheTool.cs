namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Chart;
    using TradingPlatform.BusinessLayer.Utils;

    /// <summary>
    /// Represents a Price Channel drawing tool for a specified chart panel.
    /// </summary>
    public class PriceChannelDataCacheTool : FillableDataCacheTool
    {
        /// <summary>
        /// Holds the middle line configuration; assigning it through MiddleLineOption also rebuilds
        /// both middle line pens so they never drift from these options.
        /// </summary>
        private LineOptions middleLineOptions;
        internal Pen middleLinePen;
        internal Pen middleLineRayPen;
        private bool middleLinedShowed;

        /// <summary>
        /// Gets the tool type, which is PriceChannel.
        /// </summary>
        public override DrawingType Type => DrawingType.PriceChannel;

        /// <summary>
		/// Represents a LineOptions instance that holds the configuration for the middle lines.
		/// </summary>
        public LineOptions MiddleLineOption
        {
            get => this.middleLineOptions;
            private set
            {
                this.middleLineOptions = value;
                // The shown flag follows the Enabled checkbox of the options, so turning the
                // middle line off in settings hides it without discarding its colour or width.
                this.MiddleLineShowed = this.middleLineOptions.Enabled;
                this.middleLinePen = Utils.ProcessPen(value.Color, value.Width, value.LineStyle);
                // The ray pen keeps the middle line colour and width but takes the current ray
                // style, so middle line rays match the channel's ray style rather than the middle
                // line's own dash style.
                this.middleLineRayPen = Utils.ProcessPen(value.Color, value.Width, this.StyleRay);
            }
        }

        /// <summary>
        /// Gets or sets the line style for rays associated with the channel.
        /// </summary>
        /// <remarks>Setting this property updates the appearance of the channel's ray line. The middle line ray
        /// is redrawn using the specified style and the current middle line options, if those options are set.</remarks>
        protected override LineStyle StyleRay
        {
            get => base.StyleRay;
            set
            {
                base.StyleRay = value;
                // The base constructor may set StyleRay before the middle line options exist, so
                // the ray pen is rebuilt only once options are present; MiddleLineOption's setter
                // covers the later case.
                if (this.MiddleLineOption != null)
                {
                    this.middleLineRayPen = Utils.ProcessPen(this.MiddleLineOption.Color, this.MiddleLineOption.Width, value);
                }
            }
        }

        /// <summary>
		/// Gets a value indicating whether the middle lined displayed.
		/// </summary>
		public bool MiddleLineShowed
        {
            get => this.middleLinedShowed;
            private set => this.middleLinedShowed = value;
        }

        /// <summary>
		/// Initializes a new instance of the PriceChannelDataCacheTool class with default line options for the
		/// middle channel line.
		/// </summary>
        public PriceChannelDataCacheTool()
        {
            // Set before building the options because Enabled is copied from this flag, so the
            // middle line starts visible.
            this.MiddleLineShowed = true;
            this.MiddleLineOption = new LineOptions()
            {
                LineStyle = LineStyle.Dash,
                Width = 1,
                Color = this.Color,
                WithCheckBox = true,
                Enabled = this.MiddleLineShowed,
                WithColor = true,
                WithNumeric = true,
            };
            // A channel is defined by exactly three points, matching MinPointsCount and
            // MaxPointsCount.
            this.InitPoints(3);
        }

        /// <summary>
        /// Gets the minimum number of points required for the price channel.
        /// </summary>
        public override int MinPointsCount => 3;

        /// <summary>
		/// Gets the maximum number of points.
		/// </summary>
		public override int MaxPointsCount => 3;

        /// <summary>
		/// Gets or sets the settings.
		/// </summary>
		public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;

                // Both ray checkboxes are derived from a single RayType: DoubleRay ticks both,
                // LeftRay only the first, RightRay only the second.
                settings.Add(new SettingItemBoolean(nameof(Loc._IN_FirstRay), this.RayType == DrawingRayType.LeftRay || this.RayType == DrawingRayType.DoubleRay, 3)
                {
                    Text = loc._(nameof(Loc._IN_FirstRay), null, "DataCacheAdjustable"),
                });
                settings.Add(new SettingItemBoolean(nameof(Loc._IN_SecondRay), this.RayType == DrawingRayType.RightRay || this.RayType == DrawingRayType.DoubleRay, 3)
                {
                    Text = loc._(nameof(Loc._IN_SecondRay), null, "DataCacheAdjustable"),
                });
                // Only the style of this border entry is editable; colour, width and checkbox are
                // hidden, and its style maps back to StyleRay on set.
                settings.Add(new SettingItemLineOptions(nameof(Loc._IN_Border), new LineOptions()
                {
                    WithCheckBox = false,
                    WithColor = false,
                    WithNumeric = false,
                    LineStyle = this.StyleRay,
                }, 4)
                {
                    Text = loc._(nameof(Loc._IN_Border), null, "DataCacheAdjustable"),
                });
                settings.Add(new SettingItemLineOptions(nameof(Loc._IN_MiddleLine), this.MiddleLineOption, 50)
                {
                    Text = loc._(nameof(Loc._IN_MiddleLine), null, "DataCacheAdjustable"),
                });

                return settings;
            }

            set
            {
                base.Settings = value;

                var dic = new SettingsHolder(value);

                // Middle line options are applied before the border style, so the ray pen ends up
                // built with the incoming StyleRay when both are present.
                if (dic.TryGetValue(nameof(Loc._IN_MiddleLine), out var item))
                {
                    this.MiddleLineOption = item.GetValue<LineOptions>();
                }
                if (dic.TryGetValue(nameof(Loc._IN_Border), out item))
                {
                    this.StyleRay = ((LineOptions)item.Value).LineStyle;
                }

                // The two ray checkboxes are folded back into one RayType, keeping the current
                // value when they are absent.
                this.RayType = DataCacheTool.GetRayType(value, this.RayType);
            }
        }
    }
}

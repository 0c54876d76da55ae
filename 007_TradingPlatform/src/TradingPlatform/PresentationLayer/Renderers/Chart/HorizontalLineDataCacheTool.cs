/*
 * Horizontal price line with a label, placed by one point and selected along the Y axis. Setting
 * Color also replaces LineSolidBrush, so the brush keeps the line colour. The Settings getter adds
 * a left-ray switch, a price marker switch and a ray line-style option to the base items. The
 * setter applies the base settings first and then reads those three keys back.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using Color = System.Drawing.Color;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class HorizontalLineDataCacheTool : LabelBasedLineDataCacheTool
    {
        /// <summary>
        /// Ray state flag.
        /// </summary>
        public bool LeftRay;

        private bool hovered;
        /// <summary>
        /// Hover state of tool.
        /// </summary>
        public bool IsHovered
        {
            get { return hovered; }
            set { hovered = value; }
        }

        public override DrawingType Type
        {
            get { return DrawingType.HorizontalLine; }
        }

        private bool showPriceMarker;

        /// <summary>
        /// Written only by the Settings setter in this class.
        /// </summary>
        public bool ShowPriceMarker
        {
            get { return showPriceMarker; }
            private set { showPriceMarker = value; }
        }

        public override Color Color
        {
            get { return base.Color; }
            set 
            { 
                // The base colour is set first. Then a new solid brush of the same colour replaces
                // LineSolidBrush on every assignment, even when the colour has not changed.
                base.Color = value;
                LineSolidBrush = new System.Drawing.SolidBrush(value);
            }
        }

        private System.Drawing.SolidBrush lineSolidBrush;
        /// <summary>
        /// Holds <see cref="Color"/> brush.
        /// </summary>
        internal System.Drawing.SolidBrush LineSolidBrush
        {
            get { return lineSolidBrush; }
            private set { lineSolidBrush = value; }
        }

        public HorizontalLineDataCacheTool(): base()
        {
            // Label defaults: the billet floats on the right and the label stays horizontal at the
            // top right, with rotation off. InitPoints(1) then gives the tool its single anchor.
            BilletPosition = DrawingBilletPosition.FloatingRight;
            UseRotation = false;
            LabelRotation = LineLabelRotation.Horizontal;
            LabelAlignment = LineLabelPosition.TopRight;
            InitPoints(1);
        }

        protected override void InitBlock()
        {
            base.InitBlock();
            // Runs after the base block, so selection along Y replaces whatever mode the base set.
            SelectionMode = DrawingSelectionMode.Y;
        }

        protected override string GetLocalizedFormatName(LineLabelDataFormat format)
        {
            string res;

            // Only PricePoints gets its own label here. Every other format uses the base name.
            switch (format)
            {
                case LineLabelDataFormat.PricePoints:
                    res = loc._("The Price", defValue: g.qf.냮냷());
                    break;
                default:
                    res = base.GetLocalizedFormatName(format);
                    break;
            }

            return res;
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

        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;
                // Sort indices 3, 5 and 10 decide where these items sit among the base items.
                settings.Add(new SettingItemBoolean(g.qf.냮냌(), LeftRay, 3) { Text = loc._(g.qf.납넅(), defValue: g.qf.냮냷()) });
                settings.Add(new SettingItemBoolean(g.qf.냭냎(), ShowPriceMarker, 5) { Text = loc._(g.qf.낭납(), defValue: g.qf.냮냷()) });
            
                // Only the line style is offered for the ray: the checkbox, colour and numeric
                // fields are turned off.
                settings.Add(new SettingItemLineOptions(g.qf.낙냧(), value: new LineOptions() { WithCheckBox = false, WithColor = false, WithNumeric = false, LineStyle = this.StyleRay }, sortIndex: 10) { Text = loc._(g.qf.낙냧(), defValue: g.qf.냮냷()) });
                                
                return settings;
            }
            set
            {
                base.Settings = value;
                var sH = new SettingsHolder(value);
                if (sH.TryGetValue(g.qf.냮냌(), out SettingItem v))
                    LeftRay = (bool)v.Value;

                // Only LineStyle is taken from the option. The colour and width it carries are
                // ignored.
                if (sH.TryGetValue(g.qf.낙냧(), out v))
                    this.StyleRay = ((LineOptions)v.Value).LineStyle;
                if (sH.TryGetValue(g.qf.냭냎(), out v))
                    ShowPriceMarker = v.GetValue<bool>();
            }
        }
    }
}

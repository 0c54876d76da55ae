using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    public partial class TPOChartSettings : ICustomizable, IThemeChanged
    {
        /// <summary>
        /// The colour properties here are plain get and set. Assigning one does not call
        /// RequireRedraw, so whoever changes a colour must trigger the redraw.
        /// </summary>
        public ColorResource BarNoneColor
        {
            get { return this.낒냀냛; }
            set { this.낒냀냛 = value; }
        }

        public ColorResource BarUpTextColor
        {
            get { return this.낒냀낧; }
            set { this.낒냀낧 = value; }
        }

        public ColorResource BarDownTextColor
        {
            get { return this.낒냀냲; }
            set { this.낒냀냲 = value; }
        }

        public ColorResource BarNoneTextColor
        {
            get { return this.낒냀넂; }
            set { this.낒냀넂 = value; }
        }

        public ColorResource VolumeNotLoadedColor
        {
            get { return this.낒냀냏; }
            set { this.낒냀냏 = value; }
        }

        public ColorResource VolumeColor
        {
            get { return this.낒냀널; }
            set { this.낒냀널 = value; }
        }

        public ColorResource VolumeTextColor
        {
            get { return this.낒냀냢; }
            set { this.낒냀냢 = value; }
        }

        public ColorResource HeatmapTextColor
        {
            get { return this.낒냀냙; }
            set { this.낒냀냙 = value; }
        }

        public ColorResource DeltaUpColor
        {
            get { return this.낒냀넅; }
            set { this.낒냀넅 = value; }
        }

        public ColorResource DeltaDownColor
        {
            get { return this.낒냀냑; }
            set { this.낒냀냑 = value; }
        }

        public ColorResource DeltaNoneColor
        {
            get { return this.낒냀나; }
            set { this.낒냀나 = value; }
        }

        public ColorResource DeltaUpTextColor
        {
            get { return this.낒냀넍; }
            set { this.낒냀넍 = value; }
        }

        public ColorResource DeltaDownTextColor
        {
            get { return this.낒냀냅; }
            set { this.낒냀냅 = value; }
        }

        public ColorResource DeltaNoneTextColor
        {
            get { return this.낒냀낞; }
            set { this.낒냀낞 = value; }
        }

        public ColorResource SingleProfileColor
        {
            get { return this.낒냀낮; }
            set { this.낒냀낮 = value; }
        }

        public ColorResource SingleProfileTextColor
        {
            get { return this.낒냞낿; }
            set { this.낒냞낿 = value; }
        }

        public ColorResource InitialBalanceColor
        {
            get { return this.낒냞낒; }
            set { this.낒냞낒 = value; }
        }

        public ColorResource InitialBalanceBorderColor
        {
            get { return this.낒냞낭; }
            set { this.낒냞낭 = value; }
        }

        public ColorResource LetterHoveredBackgroundColor
        {
            get { return this.낒냞넌; }
            set { this.낒냞넌 = value; }
        }

        public ColorResource InvalidProfileColor
        {
            get { return this.낒냞냶; }
            set { this.낒냞냶 = value; }
        }

        public ColorResource InvalidProfileTextColor
        {
            get { return this.낒냞냎; }
            set { this.낒냞냎 = value; }
        }

        /// <summary>
        /// A plain get and set with no copy, so the caller and these settings share one Font
        /// instance.
        /// </summary>
        public Font Font
        {
            get { return this.낒냞낰; }
            set { this.낒냞낰 = value; }
        }

        /// <summary>
        /// Builds a new list on every call, so callers may change the result without affecting
        /// later calls. The labels are looked up through loc under the "Options" group, so they
        /// follow the current UI language.
        /// </summary>
        private List<SelectItem> IntervalsCollection()
        {
            return new List<SelectItem>()
            {
                new SelectItem(loc._("M5", default (string), "Options"), BasePeriod.Minute),
                new SelectItem(loc._("M10", default (string), "Options"), BasePeriod.Hour),
                new SelectItem(loc._("M30", default (string), "Options"), BasePeriod.Day),
                new SelectItem(loc._("H1", default (string), "Options"), BasePeriod.Week),
                new SelectItem(loc._("H4", default (string), "Options"), BasePeriod.Month)
            };
        }

        /// <summary>
        /// The item values are the plain integers 0 and 1, not NativeAlignment values. Whoever
        /// reads the selection must map them back itself. The labels are localized under "Options",
        /// as in the interval list.
        /// </summary>
        private List<SelectItem> AlignmentCollection()
        {
            return new List<SelectItem>()
            {
                new SelectItem(loc._("Left", default (string), "Options"), 0),
                new SelectItem(loc._("Right", default (string), "Options"), 1)
            };
        }

        /// <summary>
        /// Plain flag with no side effect. Setting it does not raise a redraw on its own.
        /// </summary>
        public bool FixedRatio
        {
            get { return this.낒냞낣; }
            set { this.낒냞낣 = value; }
        }

        /// <summary>
        /// Plain flag with no side effect. Changing it does not rebuild the row format or raise a
        /// redraw.
        /// </summary>
        public bool ShowProfileRowCount
        {
            get { return this.낒냞냯; }
            set { this.낒냞냯 = value; }
        }

        public NativeAlignment ProfileRowTextAligment
        {
            get { return this.낒냞냬; }
            // Every assignment builds a new StringFormat, so the row text format always matches
            // the last alignment set, even when the same value is assigned again. Rows are drawn
            // on one line, centred vertically, and text too long for the cell is cut with an
            // ellipsis.
            set
            {
                this.낒냞냬 = value;
                this.profileRowStringFormat = new StringFormat()
                {
                    Alignment = this.낒냞냬 == NativeAlignment.Center ? StringAlignment.Center : this.낒냞냬 == NativeAlignment.Right ? StringAlignment.Near : StringAlignment.Far,
                    LineAlignment = StringAlignment.Center,
                    Trimming = StringTrimming.EllipsisCharacter,
                    FormatFlags = StringFormatFlags.NoWrap
                };
            }
        }

        public ColorResource ProfileRowCountBackColor
        {
            get { return this.낒냞납; }
            set { this.낒냞납 = value; }
        }

        public ColorResource ProfileRowCountForeColor
        {
            get { return this.낒냞낷; }
            set { this.낒냞낷 = value; }
        }

        /// <summary>
        /// The null-conditional call makes this a no-op when nothing is subscribed. The only change
        /// kind it reports is RequireRedraw; subscribers get no detail of what changed.
        /// </summary>
        private void RequireRedraw() => this.낒냀낱?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
    }
}
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Adds nothing to ChartSpreadRenderer. It exists only to make the base renderer creatable for
    /// a given chart.
    /// </summary>
    internal class DefaultChartSpreadRenderer : ChartSpreadRenderer
    {
        public DefaultChartSpreadRenderer(Chart chart)
          : base(chart)
        {
        }
    }
}

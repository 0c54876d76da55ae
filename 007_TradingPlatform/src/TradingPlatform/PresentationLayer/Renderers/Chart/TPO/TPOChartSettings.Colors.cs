/*
 * Holds the colour, font, layout and profile-row options of the TPO chart settings as properties
 * over private fields, and builds the choice lists for the interval and alignment selectors. The
 * properties here read or write their field with no checking, and none of their setters raises a
 * notification. The profile-row alignment setter is the one exception to plain storage: it also
 * rebuilds the StringFormat used to draw row text. Listeners hear of a change only through
 * RequireRedraw, which raises settingsChanged with the RequireRedraw change type. The file also
 * declares a spread renderer that adds nothing to its base class.
 */
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    public partial class TPOChartSettings : ICustomizable, IThemeChanged
    {
        /// <summary>
        /// Like the other colour properties below, this one stores whatever it is given, null
        /// included, and does not request a redraw by itself.
        /// </summary>
        public ColorResource BarNoneColor
        {
            get { return this.barNoneColor; }
            set { this.barNoneColor = value; }
        }

        public ColorResource BarUpTextColor
        {
            get { return this.barUpTextColor; }
            set { this.barUpTextColor = value; }
        }

        public ColorResource BarDownTextColor
        {
            get { return this.barDownTextColor; }
            set { this.barDownTextColor = value; }
        }

        public ColorResource BarNoneTextColor
        {
            get { return this.barNoneTextColor; }
            set { this.barNoneTextColor = value; }
        }

        public ColorResource VolumeNotLoadedColor
        {
            get { return this.volumeNotLoadedColor; }
            set { this.volumeNotLoadedColor = value; }
        }

        public ColorResource VolumeColor
        {
            get { return this.volumeColor; }
            set { this.volumeColor = value; }
        }

        public ColorResource VolumeTextColor
        {
            get { return this.volumeTextColor; }
            set { this.volumeTextColor = value; }
        }

        public ColorResource HeatmapTextColor
        {
            get { return this.heatmapTextColor; }
            set { this.heatmapTextColor = value; }
        }

        public ColorResource DeltaUpColor
        {
            get { return this.deltaUpColor; }
            set { this.deltaUpColor = value; }
        }

        public ColorResource DeltaDownColor
        {
            get { return this.deltaDownColor; }
            set { this.deltaDownColor = value; }
        }

        public ColorResource DeltaNoneColor
        {
            get { return this.deltaNoneColor; }
            set { this.deltaNoneColor = value; }
        }

        public ColorResource DeltaUpTextColor
        {
            get { return this.deltaUpTextColor; }
            set { this.deltaUpTextColor = value; }
        }

        public ColorResource DeltaDownTextColor
        {
            get { return this.deltaDownTextColor; }
            set { this.deltaDownTextColor = value; }
        }

        public ColorResource DeltaNoneTextColor
        {
            get { return this.deltaNoneTextColor; }
            set { this.deltaNoneTextColor = value; }
        }

        public ColorResource SingleProfileColor
        {
            get { return this.singleProfileColor; }
            set { this.singleProfileColor = value; }
        }

        public ColorResource SingleProfileTextColor
        {
            get { return this.singleProfileTextColor; }
            set { this.singleProfileTextColor = value; }
        }

        public ColorResource InitialBalanceColor
        {
            get { return this.initialBalanceColor; }
            set { this.initialBalanceColor = value; }
        }

        public ColorResource InitialBalanceBorderColor
        {
            get { return this.initialBalanceBorderColor; }
            set { this.initialBalanceBorderColor = value; }
        }

        public ColorResource LetterHoveredBackgroundColor
        {
            get { return this.letterHoveredBackgroundColor; }
            set { this.letterHoveredBackgroundColor = value; }
        }

        public ColorResource InvalidProfileColor
        {
            get { return this.invalidProfileColor; }
            set { this.invalidProfileColor = value; }
        }

        public ColorResource InvalidProfileTextColor
        {
            get { return this.invalidProfileTextColor; }
            set { this.invalidProfileTextColor = value; }
        }

        public Font Font
        {
            get { return this.font; }
            set { this.font = value; }
        }

        /// <summary>
        /// Builds a new list on each call, so a caller can change it without affecting later calls.
        /// Each item pairs a localised label with the Period it selects, giving five entries in
        /// ascending length from (Minute, 5) to (Hour, 4).
        /// </summary>
        private List<SelectItem> IntervalsCollection()
        {
            return new List<SelectItem>()
            {
                new SelectItem(loc._("M5", default (string), "Options"), new Period(BasePeriod.Minute, 5)),
                new SelectItem(loc._("M10", default (string), "Options"), new Period(BasePeriod.Minute, 10)),
                new SelectItem(loc._("M30", default (string), "Options"), new Period(BasePeriod.Minute, 30)),
                new SelectItem(loc._("H1", default (string), "Options"), new Period(BasePeriod.Hour, 1)),
                new SelectItem(loc._("H4", default (string), "Options"), new Period(BasePeriod.Hour, 4))
            };
        }

        /// <summary>
        /// Returns two items, with Left carrying 0 and Right carrying 1. No Center choice is
        /// offered here, although the ProfileRowTextAligment setter also handles
        /// NativeAlignment.Center.
        /// </summary>
        private List<SelectItem> AlignmentCollection()
        {
            return new List<SelectItem>()
            {
                new SelectItem(loc._("Left", default (string), "Options"), 0),
                new SelectItem(loc._("Right", default (string), "Options"), 1)
            };
        }

        public bool FixedRatio
        {
            get { return this.fixedRatio; }
            set { this.fixedRatio = value; }
        }

        public bool ShowProfileRowCount
        {
            get { return this.showProfileRowCount; }
            set { this.showProfileRowCount = value; }
        }

        /// <summary>
        /// Assigning through this property keeps profileRowStringFormat in step with
        /// profileRowAlignment. Writing the field directly would leave the previous format in use.
        /// </summary>
        public NativeAlignment ProfileRowTextAligment
        {
            get { return this.profileRowAlignment; }
            set
            {
                this.profileRowAlignment = value;
                // Maps Center to Center, Left to Near and any other value to Far, so Right yields
                // Far. Text is centred vertically, never wraps, and is cut with an ellipsis when
                // it overflows the row. A new StringFormat is created on every assignment, even
                // when the value is unchanged.
                this.profileRowStringFormat = new StringFormat()
                {
                    Alignment = this.profileRowAlignment == NativeAlignment.Center ? StringAlignment.Center : this.profileRowAlignment == NativeAlignment.Left ? StringAlignment.Near : StringAlignment.Far,
                    LineAlignment = StringAlignment.Center,
                    Trimming = StringTrimming.EllipsisCharacter,
                    FormatFlags = StringFormatFlags.NoWrap
                };
            }
        }

        public ColorResource ProfileRowCountBackColor
        {
            get { return this.profileRowCountBackColor; }
            set { this.profileRowCountBackColor = value; }
        }

        public ColorResource ProfileRowCountForeColor
        {
            get { return this.profileRowCountForeColor; }
            set { this.profileRowCountForeColor = value; }
        }

        /// <summary>
        /// The null-conditional call makes this do nothing when no handler is attached to
        /// settingsChanged. Handlers receive TPOChartSettingsChangesType.RequireRedraw as their
        /// only argument.
        /// </summary>
        private void RequireRedraw() => this.settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
    }
}
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Declares no members beyond a constructor, so all of its behaviour comes from
    /// ChartSpreadRenderer.
    /// </summary>
    internal class DefaultChartSpreadRenderer : ChartSpreadRenderer
    {
        /// <summary>
        /// Passes the chart straight to the base constructor and does no setup of its own.
        /// </summary>
        public DefaultChartSpreadRenderer(Chart chart)
          : base(chart)
        {
        }
    }
}

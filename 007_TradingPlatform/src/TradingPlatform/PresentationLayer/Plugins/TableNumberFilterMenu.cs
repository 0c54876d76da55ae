using System;

namespace TradingPlatform.PresentationLayer.Plugins;

public class TableNumberFilterMenu : TableFilterMenu
{
    /// <summary>
    /// Filtering by <c>greater than or equal to...</c>.
    /// </summary>
    public decimal? MoreEqualThan { get; set; }

    /// <summary>
    /// Filtering by <c>less than...</c>.
    /// </summary>
    public decimal? LessThan { get; set; }

    /// <summary>
    /// Event that triggers when a filter <see cref="TableNumberFilterMenu.MoreEqualThan"/> and/or <see cref="TableNumberFilterMenu.LessThan"/> is changed.
    /// </summary>
    public Action ValueChanged { get; set; }

    /// <summary>
    /// The range includes the lower bound but not the upper: with 5 and 10, a value of 5 passes and
    /// 10 does not. Either bound alone applies the filter.
    /// </summary>
    public override bool IsFilterApplied => this.MoreEqualThan.HasValue || this.LessThan.HasValue;
}

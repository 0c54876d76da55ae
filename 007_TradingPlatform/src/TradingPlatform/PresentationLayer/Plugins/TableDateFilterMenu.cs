using System;

namespace TradingPlatform.PresentationLayer.Plugins;

public class TableDateFilterMenu : TableFilterMenu
{
    public DateTime? StartDate { get; set; }

    public DateTime? EndDate { get; set; }

    /// <summary>
    /// Event that triggers when a filter <see cref="TableDateFilterMenu.StartDate"/> and/or <see cref="TableDateFilterMenu.EndDate"/> is changed.
    /// </summary>
    public Action ValueChanged { get; set; }

    /// <summary>
    /// Either bound alone applies the filter, so a range may be open at one end.
    /// </summary>
    public override bool IsFilterApplied => this.StartDate.HasValue || this.EndDate.HasValue;
}

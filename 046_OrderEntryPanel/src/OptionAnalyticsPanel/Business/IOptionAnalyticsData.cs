/*
 * Option series data: an IList of series, a List of selected series and a strike count, all
 * settable.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Options;

namespace OptionAnalyticsPanel.Business;

public interface IOptionAnalyticsData
{
    IList<OptionSerie> Series { get; set; }
    List<OptionSerie> SelectedSeries { get; set; }
    int StrikesCount { get; set; }
}

namespace Requests;

/// <summary>
/// Named accessors of the part's hidden string table (command texts, separators, messages). Not decoded: each accessor
/// returns a marker made from its own name.
/// </summary>
internal static class Strings
{
    internal static string AllUpdateFieldNamesCommand() => "{AllUpdateFieldNamesCommand}";

    internal static string BeginDateRequiredMessage() => "{BeginDateRequiredMessage}";

    internal static string DateTimeFormat() => "{DateTimeFormat}";

    internal static string EndDateRequiredMessage() => "{EndDateRequiredMessage}";

    internal static string FieldSeparator() => "{FieldSeparator}";

    internal static string FilterTimeFormat() => "{FilterTimeFormat}";

    internal static string ForceRefreshCommand() => "{ForceRefreshCommand}";

    internal static string IntervalBarsByCountCommand() => "{IntervalBarsByCountCommand}";

    internal static string IntervalBarsByDaysCommand() => "{IntervalBarsByDaysCommand}";

    internal static string IntervalBarsByRangeCommand() => "{IntervalBarsByRangeCommand}";

    internal static string IntervalPositiveMessage() => "{IntervalPositiveMessage}";

    internal static string IntervalTooLongMessage() => "{IntervalTooLongMessage}";

    internal static string Level2RemoveWatchCommand() => "{Level2RemoveWatchCommand}";

    internal static string Level2WatchCommand() => "{Level2WatchCommand}";

    internal static string ListSeparator() => "{ListSeparator}";

    internal static string MarketByOrderWatchCommand() => "{MarketByOrderWatchCommand}";

    internal static string MaxDatapointsMessage() => "{MaxDatapointsMessage}";

    internal static string MaxDaysRequiredMessage() => "{MaxDaysRequiredMessage}";

    internal static string NewsDateFormat() => "{NewsDateFormat}";

    internal static string NewsHeadlinesCommand() => "{NewsHeadlinesCommand}";

    internal static string NewsListCommand() => "{NewsListCommand}";

    internal static string NewsStoryCommand() => "{NewsStoryCommand}";

    internal static string PriceLevelWatchCommand() => "{PriceLevelWatchCommand}";

    internal static string RangeSeparator() => "{RangeSeparator}";

    internal static string RegionalWatchCommand() => "{RegionalWatchCommand}";

    internal static string RemoveWatchCommand() => "{RemoveWatchCommand}";

    internal static string SessionListCommand() => "{SessionListCommand}";

    internal static string SymbolByNameCommand() => "{SymbolByNameCommand}";

    internal static string SymbolByTickerCommand() => "{SymbolByTickerCommand}";

    internal static string SymbolFilterCommand() => "{SymbolFilterCommand}";

    internal static string SymbolRequiredMessage() => "{SymbolRequiredMessage}";

    internal static string TicksByCountCommand() => "{TicksByCountCommand}";

    internal static string TicksByDaysCommand() => "{TicksByDaysCommand}";

    internal static string TicksByRangeCommand() => "{TicksByRangeCommand}";

    internal static string TradesOnlyWatchCommand() => "{TradesOnlyWatchCommand}";

    internal static string UnwatchAllCommand() => "{UnwatchAllCommand}";

    internal static string WatchCommand() => "{WatchCommand}";

    internal static string DailyBarsByRangeCommand() => "{DailyBarsByRangeCommand}";

    internal static string WeeklyBarsCommand() => "{WeeklyBarsCommand}";

    internal static string MonthlyBarsCommand() => "{MonthlyBarsCommand}";

    internal static string NewsOnCommand() => "{NewsOnCommand}";

    internal static string NewsOffCommand() => "{NewsOffCommand}";

}

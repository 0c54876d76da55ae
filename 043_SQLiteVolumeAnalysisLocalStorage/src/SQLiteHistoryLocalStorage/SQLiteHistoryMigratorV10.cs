using SQLiteHistoryStorage;

namespace SQLiteHistoryLocalStorage
{
    /// <summary>
    /// The item tables of the version-10 history schema, by the kind of items SQLiteHistoryLocalStorage keeps in each:
    /// the tables HistoryStorageQueries creates and migrates (bars, bid/ask ticks, trades, level2, DOM, time
    /// statistics, volume profiles).
    /// </summary>
    internal static class SQLiteHistoryMigratorV10
    {
        /// <summary>Bars (tick-bar and time aggregations).</summary>
        internal const string SQL_AGGREGATION_TICK = HistoryStorageQueries.TableBar;

        /// <summary>Bid/ask ticks.</summary>
        internal const string SQL_AGGREGATION_TICK_BAR = HistoryStorageQueries.TableTick;

        /// <summary>Trades (last ticks).</summary>
        internal const string SQL_AGGREGATION_TIME = HistoryStorageQueries.TableLast;

        internal const string SQL_AGGREGATION_LEVEL_2 = HistoryStorageQueries.TableLevel2;

        internal const string SQL_AGGREGATION_DOM = HistoryStorageQueries.TableDom;

        internal const string SQL_AGGREGATION_TIME_STATISTICS = HistoryStorageQueries.TableTimeStatistics;

        internal const string SQL_AGGREGATION_VOLUME_PROFIL = HistoryStorageQueries.TableVolumeProfile;
    }
}

/*
 * Keeps the SQLite schema of the history storage and every query run against it, as extension
 * methods on SQLiteConnection that attach the caller's SQLiteTransaction to each command. A stored
 * series is a description row that points by id to a row in one parameter table per aggregation
 * kind, so lookups and inserts resolve the parameter row first and the description second. Insert
 * methods write items in batches of up to ten rows, and Read methods return open readers filtered
 * by description id and a range of DateTime ticks. CreateTables builds a fresh schema, and Migrate
 * runs the numbered Migrations to upgrade an older one.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Data.SQLite;
using System.Linq;
using Sql;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.History.Storage;
using TradingPlatform.BusinessLayer.Modules.Utilities.SQLite;
using TradingPlatform.BusinessLayer.Modules.Utilities.SQLite.Extensions;
using TradingPlatform.BusinessLayer.Utils;

namespace SQLiteHistoryStorage;

#nullable enable
/// <summary>
/// Holds no state of its own. Each method works on the connection and transaction it is given, so
/// multi-step operations such as InsertDescription or a migration are atomic only if the caller
/// commits or rolls back that transaction as a whole.
/// </summary>
internal static class HistoryStorageQueries
{
    /// <summary>
    /// These names are internal, so code outside this class can pass them to DeleteItems or
    /// GetItemsCount. Both methods place the table argument into their SQL text exactly as given.
    /// </summary>
    internal const string		TableBar										=				"BAR";
    internal const string		TableTick										=				"TICK";
    internal const string		TableLast										=				"LAST";
    internal const string		TableLevel2										=				"LEVEL2";
    internal const string		TableDom										=				"DOM";
    internal const string		TableTimeStatistics								=				"TABLE_TIME_STATISTICS";
    internal const string		TableVolumeProfile								=				"TABLE_VOLUME_PROFILE";
    internal const string		TableAggregationParametersTick					=				"AGGREGATION_PARAMETERS_TICK";
    internal const string		TableAggregationParametersTickBars				=				"AGGREGATION_PARAMETERS_TICK_BARS";
    internal const string		TableAggregationParametersTime					=				"AGGREGATION_PARAMETERS_TIME";
    internal const string		TableAggregationParametersLevel2				=				"AGGREGATION_PARAMETERS_LEVEL2";
    internal const string		TableAggregationParametersDomByTime				=				"AGGREGATION_PARAMETERS_DOM_BY_TIME";
    internal const string		TableAggregationParametersDomByUpdatesCount		=				"AGGREGATION_PARAMETERS_DOM_BY_UPDATES_COUNT";
    internal const string		TableAggregationParametersTimeStatistics		=				"TABLE_AGGREGATION_PARAMETERS_TIME_STATISTICS";
    internal const string		TableAggregationParametersVolumeProfile			=				"TABLE_AGGREGATION_PARAMETERS_VOLUME_PROFILE";

    private const string		TableDescription					=				"DESCRIPTION";
    private const string		TableRequest						=				"REQUEST";
    private const string		ColumnId							=				"id";
    private const string		ColumnDescriptionId					=				"description_id";
    private const string		ColumnTime							=				"time";
    private const string		ColumnOpen							=				"open";
    private const string		ColumnHigh							=				"high";
    private const string		ColumnLow							=				"low";
    private const string		ColumnClose							=				"close";
    private const string		ColumnVolume						=				"volume";
    private const string		ColumnTicks							=				"ticks";
    private const string		ColumnOpenInterest					=				"open_interest";
    private const string		ColumnBuyer							=				"buyer";
    private const string		ColumnSeller						=				"seller";
    private const string		ColumnFundingRates					=				"funding_rates";
    private const string		ColumnQuoteAssetVolume				=				"quote_asset_volume";
    private const string		ColumnBid							=				"bid";
    private const string		ColumnBidSize						=				"bid_size";
    private const string		ColumnBidTickDirection				=				"bid_tick_direction";
    private const string		ColumnAsk							=				"ask";
    private const string		ColumnAskSize						=				"ask_size";
    private const string		ColumnAskTickDirection				=				"ask_tick_direction";
    private const string		ColumnPrice							=				"price";
    private const string		ColumnAggressor						=				"aggressor";
    private const string		ColumnTickDirection					=				"tick_direction";
    private const string		ColumnSize							=				"size";
    private const string		ColumnPriceType						=				"price_type";
    private const string		ColumnClosed						=				"closed";
    private const string		ColumnOrderId						=				"order_id";
    private const string		ColumnOrderTime						=				"order_time";
    private const string		ColumnGroupId						=				"group_id";
    private const string		ColumnVolumeBuy						=				"volume_buy";
    private const string		ColumnVolumeSell					=				"volume_sell";
    private const string		ColumnTrades						=				"trades";
    private const string		ColumnTradesBuy						=				"trades_buy";
    private const string		ColumnTradesSell					=				"trades_sell";
    private const string		ColumnSymbol						=				"symbol";
    private const string		ColumnAggregationName				=				"aggregation_name";
    private const string		ColumnAggregationParametersId		=				"aggregation_parameters_id";
    private const string		ColumnTicksCount					=				"ticks_count";
    private const string		ColumnPeriod						=				"period";
    private const string		ColumnType							=				"type";
    private const string		ColumnFrom							=				"from";
    private const string		ColumnTo							=				"to";

    /// <summary>
    /// Builds the schema in a single pass inside the given transaction. Each market-data table gets
    /// a composite index on its description-id and time columns, which are the two columns that
    /// DeleteItems and every Read method filter on. Each column map gives a column name and its
    /// type text, and the last argument is passed to every CreateTable call in the same way.
    /// </summary>
    internal static void 					CreateTables						(this SQLiteConnection connection, SQLiteTransaction transaction)
    {
        // This is the table ReadBars selects from. Migrations 3, 5 and 6 add three of these
        // columns to older databases, so a fresh schema and a migrated one end up with the same
        // column set.
        using (var command = connection.CreateTable(Strings.낿(), new Dictionary<string, string>
        {
            [Strings.낒()] = Strings.낭(),
            [Strings.넌()] = Strings.낭(),
            [Strings.냶()] = Strings.낭(),
            [Strings.냎()] = Strings.낭(),
            [Strings.낰()] = Strings.낣(),
            [Strings.냯()] = Strings.냬(),
            [Strings.납()] = Strings.낭(),
            [Strings.낷()] = Strings.냬(),
            [Strings.냂()] = Strings.낭(),
            [Strings.낤()] = Strings.낭(),
            [Strings.냭()] = Strings.낭(),
        }, null, Strings.너()).WithTransaction(transaction))
            command.ExecuteNonQuery();

        // Indexes the description-id and time pair so that the range filters in ReadBars and
        // DeleteItems can seek instead of scanning the whole table.
        using (var command = connection.CreateIndex(Strings.난(), Strings.낿(), new[] { Strings.낰(), Strings.냯() }).WithTransaction(transaction))
            command.ExecuteNonQuery();

        // This is the table ReadQuotes selects from. Its last two columns are the ones migration 2
        // adds to databases created before version 2.
        using (var command = connection.CreateTable(Strings.냣(), new Dictionary<string, string>
        {
            [Strings.넎()] = Strings.낭(),
            [Strings.냤()] = Strings.낭(),
            [Strings.냡()] = Strings.낭(),
            [Strings.낙()] = Strings.낭(),
            [Strings.낰()] = Strings.낣(),
            [Strings.냯()] = Strings.냬(),
            [Strings.낗()] = Strings.낣(),
            [Strings.냕()] = Strings.낣(),
        }, null, Strings.너()).WithTransaction(transaction))
            command.ExecuteNonQuery();

        using (var command = connection.CreateIndex(Strings.냀(), Strings.냣(), new[] { Strings.낰(), Strings.냯() }).WithTransaction(transaction))
            command.ExecuteNonQuery();

        // This is the table ReadTrades selects from. Migrations 2 to 6 each add some of these
        // columns to older databases, and every column they add also appears here.
        using (var command = connection.CreateTable(Strings.냞(), new Dictionary<string, string>
        {
            [Strings.냼()] = Strings.낭(),
            [Strings.낰()] = Strings.낣(),
            [Strings.냯()] = Strings.냬(),
            [Strings.납()] = Strings.낭(),
            [Strings.넄()] = Strings.낣(),
            [Strings.냮()] = Strings.낣(),
            [Strings.냂()] = Strings.낭(),
            [Strings.냴()] = Strings.냖(),
            [Strings.냄()] = Strings.냖(),
            [Strings.낤()] = Strings.낭(),
            [Strings.냭()] = Strings.낭(),
        }, null, Strings.너()).WithTransaction(transaction))
            command.ExecuteNonQuery();

        using (var command = connection.CreateIndex(Strings.냋(), Strings.냞(), new[] { Strings.낰(), Strings.냯() }).WithTransaction(transaction))
            command.ExecuteNonQuery();

        // Uses the same helper that migration 7 runs, so the Level2 and DOM tables are identical
        // whether they are created here or by an upgrade.
        CreateLevel2Tables(connection, transaction);

        // Description table with symbol id, aggregation name and parameter id columns.
        // GetDescriptionId matches all three, and InsertDescription fills all three. Migration 8
        // adds the last two columns to older databases.
        using (var command = connection.CreateTable(Strings.낟(), new Dictionary<string, string>
        {
            [Strings.냆()] = Strings.냘(),
            [Strings.날()] = Strings.냘(),
            [Strings.남()] = Strings.낣(),
        }, null, Strings.너()).WithTransaction(transaction))
            command.ExecuteNonQuery();

        // Creates the parameter tables and the time-statistics tables through the helpers that
        // migrations 8 and 9 also call. This keeps fresh and upgraded schemas aligned for those
        // versions.
        CreateAggregationParametersTables(connection, transaction);
        CreateTimeStatisticsTables(connection, transaction);

        // Request-interval table. GetRequestIntervals reads its first two columns back as the From
        // and To DateTime ticks, and the third column holds the description id.
        using (var command = connection.CreateTable(Strings.낺(), new Dictionary<string, string>
        {
            [Strings.낚()] = Strings.냬(),
            [Strings.냸()] = Strings.냬(),
            [Strings.낰()] = Strings.낣(),
        }, null, Strings.너()).WithTransaction(transaction))
            command.ExecuteNonQuery();

        // Indexes only the description-id column, because GetRequestIntervals and
        // DeleteRequestIntervals filter on nothing else.
        using (var command = connection.CreateIndex(Strings.낸(), Strings.낺(), new[] { Strings.낰() }).WithTransaction(transaction))
            command.ExecuteNonQuery();
    }

    /// <summary>
    /// Finds the id of the parameter row that matches the aggregation's values. The switch picks
    /// the parameter table for the aggregation's runtime type. Tick, TickBars and Time also match
    /// on (int)HistoryType, while the DOM, statistics and profile kinds match only on their count
    /// or period. Returns null when no row matches, which InsertDescription and migration 8 treat
    /// as the signal to insert one.
    /// </summary>
    internal static int?					GetAggregationParametersId			(this SQLiteConnection connection, SQLiteTransaction transaction, HistoryDescription description)
    {
        // Values are interpolated as text, so a Period is compared by its string form. A match
        // therefore depends on InsertAggregationParameters having written the same form. Any
        // aggregation type not listed here throws an exception that includes its name.
        var query = description.Aggregation switch
        {
            HistoryAggregationTick aggregation =>
                $"{Strings.낦()}{Strings.낽()}" +
                $"{Strings.냵()}{Strings.냚()}" +
                $"{Strings.냇()}{Strings.넁()}{Strings.넏()}{(int)aggregation.HistoryType}",

            HistoryAggregationTickBars aggregation =>
                $"{Strings.낦()}{Strings.낽()}" +
                $"{Strings.냵()}{Strings.냧()}" +
                $"{Strings.냇()}{Strings.냪()}{Strings.넏()}{aggregation.TicksCount}" +
                $"{Strings.냟()}{Strings.넁()}{Strings.넏()}{(int)aggregation.HistoryType}",

            HistoryAggregationTime aggregation =>
                $"{Strings.낦()}{Strings.낽()}" +
                $"{Strings.냵()}{Strings.넑()}" +
                $"{Strings.냇()}{Strings.낵()}{Strings.났()}{aggregation.Period}" +
                $"{Strings.낡()}{Strings.넁()}{Strings.넏()}{(int)aggregation.HistoryType}",

            HistoryAggregationLevel2 =>
                Strings.낲(),

            HistoryAggregationDomByUpdatesCount aggregation =>
                $"{Strings.낦()}{Strings.낽()}" +
                $"{Strings.냵()}{Strings.낕()}" +
                $"{Strings.냇()}{Strings.냪()}{Strings.넏()}{aggregation.TicksCount}",

            HistoryAggregationDomByTime aggregation =>
                $"{Strings.낦()}{Strings.낽()}" +
                $"{Strings.냵()}{Strings.낢()}" +
                $"{Strings.냇()}{Strings.낵()}{Strings.났()}{aggregation.Period}{Strings.낶()}",

            HistoryAggregationTimeStatistics aggregation =>
                $"{Strings.낦()}{Strings.낽()}" +
                $"{Strings.냵()}{Strings.낾()}" +
                $"{Strings.냇()}{Strings.낵()}{Strings.났()}{aggregation.Period}{Strings.낶()}",

            HistoryAggregationVolumeProfile aggregation =>
                $"{Strings.낦()}{Strings.낽()}" +
                $"{Strings.냵()}{Strings.낓()}" +
                $"{Strings.냇()}{Strings.낵()}{Strings.났()}{aggregation.Period}{Strings.낶()}",

            _ =>
                throw new Exception(Strings.낻() + description.Aggregation.Name)
        };

        // ExecuteScalar yields the first column of the first row, or null when no row comes back.
        // SQLite integers arrive as long, so a found id of 42L becomes 42, while null or a
        // non-long value becomes null.
        using (var command = connection.CreateCommand(query).WithTransaction(transaction))
            return command.ExecuteScalar() is long id ? (int)id : null;
    }

    /// <summary>
    /// Resolves a description in two steps, because a description row refers to its aggregation by
    /// parameter id. If no parameter row exists, no description can match, so the method returns
    /// null without running the second query.
    /// </summary>
    internal static int?					GetDescriptionId					(this SQLiteConnection connection, SQLiteTransaction transaction, HistoryDescription description)
    {
        int? aggregationParametersId = connection.GetAggregationParametersId(transaction, description);

        if (aggregationParametersId == null)
            return null;

        // Matches the symbol id, the aggregation name and the parameter id together. The same
        // symbol can therefore have one description per distinct aggregation.
        string query =
            $"{Strings.낦()}{Strings.낽()}" +
            $"{Strings.냵()}{Strings.낟()}{Strings.냐()}" +
            $"{Strings.냝()}" +
            $"{Strings.냆()}{Strings.났()}{description.SymbolId}{Strings.낡()}" +
            $"{Strings.날()}{Strings.났()}{description.Aggregation.Name}{Strings.낡()}" +
            $"{Strings.남()}{Strings.넏()}{aggregationParametersId}";
        
        using (var command = connection.CreateCommand(query).WithTransaction(transaction))
            return command.ExecuteScalar() is long id ? (int)id : null;
    }

    /// <summary>
    /// Rebuilds a HistoryDescription for each stored description row whose aggregation name is
    /// recognised. Each row triggers a second query against the parameter table for that kind. That
    /// query runs on the same connection and transaction while the outer reader is still open.
    /// </summary>
    internal static List<HistoryDescription> 	GetHistoryDescriptions				(this SQLiteConnection connection, SQLiteTransaction transaction)
    {
        var descriptions = new List<HistoryDescription>();

        string descriptionsQuery =
            Strings.냜();

        using (var descriptionsCommand = connection.CreateCommand(descriptionsQuery).WithTransaction(transaction))
        using (var descriptionsReader = descriptionsCommand.ExecuteReader())
        {
            // Enumerating the data reader with foreach yields one DbDataRecord per row and
            // advances the reader on each step.
            foreach (DbDataRecord record in descriptionsReader)
            {
                var symbolId			= (string?)record[Strings.냆()];
                var aggregationName		= (string?)record[Strings.날()];

                // The parameter id is stored as an SQLite integer, so it is read as long and then
                // interpolated into the per-kind query below.
                long aggregationParametersId =
                    (long)record[Strings.남()];

                // Rows with a null aggregation name cannot be mapped to any aggregation type, so
                // they are left out of the result.
                if (aggregationName == null)
                    continue;

                HistoryAggregation aggregation;
                
                // Each branch compares the stored name with a fixed name, so these names must
                // equal the Aggregation.Name values that InsertDescription writes. Names that
                // match no branch fall through to the final else and are skipped.
                if (aggregationName == Strings.냻())
                {
                    string query =
                        $"{Strings.낦()}{Strings.넁()}" +
                        $"{Strings.냵()}{Strings.냚()}" +
                        $"{Strings.냇()}{Strings.낽()}{Strings.넏()}{aggregationParametersId}";

                    using var command = connection.CreateCommand(query).WithTransaction(transaction);
                    using var reader = command.ExecuteReader();

                    // Only the first row is used, because one parameter row is expected for a
                    // given id. The columns read below come from that row.
                    reader.Read();

                    // The stored integer comes back as long, so it is narrowed to int before the
                    // cast to HistoryType.
                    aggregation					= new HistoryAggregationTick((HistoryType)(int)(long)reader[Strings.넁()]);
                }
                else if (aggregationName == Strings.냱())
                {
                    string query =
                        $"{Strings.낦()}{Strings.냪()}{Strings.낫()}{Strings.넁()}" +
                        $"{Strings.냵()}{Strings.냧()}" +
                        $"{Strings.냇()}{Strings.낽()}{Strings.넏()}{aggregationParametersId}";

                    using var command = connection.CreateCommand(query).WithTransaction(transaction);
                    using var reader = command.ExecuteReader();

                    reader.Read();

                    int ticksCount =
                        (int)(long)reader[Strings.냪()];

                    HistoryType historyType			=
                        (HistoryType)(int)(long)reader[Strings.넁()];

                    aggregation					= new HistoryAggregationTickBars(ticksCount, historyType);
                }
                else if (aggregationName == Strings.냁())
                {
                    string query =
                        $"{Strings.낦()}{Strings.낵()}{Strings.낫()}{Strings.넁()}" +
                        $"{Strings.냵()}{Strings.넑()}" +
                        $"{Strings.냇()}{Strings.낽()}{Strings.넏()}{aggregationParametersId}";

                    using var command = connection.CreateCommand(query).WithTransaction(transaction);
                    using var reader = command.ExecuteReader();

                    reader.Read();

                    // The period is stored as text and turned back into a Period here, which
                    // mirrors how GetAggregationParametersId and InsertAggregationParameters write
                    // it.
                    Period.TryParse((string)reader[Strings.낵()], out Period period);

                    HistoryType historyType		=
                        (HistoryType)(int)(long)reader[Strings.넁()];

                    aggregation				= new HistoryAggregationTime(period, historyType);
                }
                else if (aggregationName == Strings.냠())
                {
                    // Level2 carries no parameters, so no per-kind query is needed to rebuild it.
                    aggregation					= new HistoryAggregationLevel2();
                }
                else if (aggregationName == Strings.낔())
                {
                    string query =
                        $"{Strings.낦()}{Strings.냪()}" +
                        $"{Strings.냵()}{Strings.낕()}" +
                        $"{Strings.냇()}{Strings.낽()}{Strings.넏()}{aggregationParametersId}";

                    using var command = connection.CreateCommand(query).WithTransaction(transaction);
                    using var reader = command.ExecuteReader();

                    reader.Read();

                    int ticksCount			=
                        (int)(long)reader[Strings.냪()];

                    aggregation					= new HistoryAggregationDomByUpdatesCount(ticksCount);
                }
                else if (aggregationName == Strings.냩())
                {
                    string query =
                        $"{Strings.낦()}{Strings.낵()}" +
                        $"{Strings.냵()}{Strings.낢()}" +
                        $"{Strings.냇()}{Strings.낽()}{Strings.넏()}{aggregationParametersId}";

                    using var command = connection.CreateCommand(query).WithTransaction(transaction);
                    using var reader = command.ExecuteReader();

                    reader.Read();

                    Period.TryParse((string)reader[Strings.낵()], out Period period);

                    aggregation					= new HistoryAggregationDomByTime(period);
                }
                else if (aggregationName == Strings.냗())
                {
                    string query =
                        $"{Strings.낦()}{Strings.낵()}" +
                        $"{Strings.냵()}{Strings.낾()}" +
                        $"{Strings.냇()}{Strings.낽()}{Strings.넏()}{aggregationParametersId}";

                    using var command = connection.CreateCommand(query).WithTransaction(transaction);
                    using var reader = command.ExecuteReader();

                    reader.Read();

                    Period.TryParse((string)reader[Strings.낵()], out Period period);

                    aggregation					= new HistoryAggregationTimeStatistics(period);
                }
                else if (aggregationName == Strings.냿())
                {
                    string query =
                        $"{Strings.낦()}{Strings.낵()}" +
                        $"{Strings.냵()}{Strings.낓()}" +
                        $"{Strings.냇()}{Strings.낽()}{Strings.넏()}{aggregationParametersId}";

                    using var command = connection.CreateCommand(query).WithTransaction(transaction);
                    using var reader = command.ExecuteReader();

                    reader.Read();

                    Period.TryParse((string)reader[Strings.낵()], out Period period);

                    aggregation					= new HistoryAggregationVolumeProfile(period);
                }
                else
                    continue;

                // One description is added per recognised row, in the order the reader returns the
                // rows.
                descriptions.Add(new HistoryDescription(symbolId!, aggregation));
            }

            return descriptions;
        }
    }

    /// <summary>
    /// Inserts one new parameter row for the description's aggregation without checking whether a
    /// matching row already exists. InsertDescription and migration 8 avoid duplicates by calling
    /// GetAggregationParametersId first and inserting only when it returns null.
    /// </summary>
    internal static void 					InsertAggregationParameters			(this SQLiteConnection connection, SQLiteTransaction transaction, HistoryDescription description)
    {
        string query;

        switch (description.Aggregation)
        {
            // HistoryType is stored as its int value, which is the same form the lookup compares
            // against.
            case HistoryAggregationTick aggregation:
                    query =
                        $"{Strings.넊()}{Strings.냚()}" +
                        $"{Strings.냃()}{Strings.넁()}" +
                        $"{Strings.냒()}{(int)aggregation.HistoryType}{Strings.넇()}";

                    break;

            case HistoryAggregationTickBars aggregation:
                    query =
                        $"{Strings.넊()}{Strings.냧()}" +
                        $"{Strings.냃()}{Strings.냪()}{Strings.냾()}{Strings.넁()}" +
                        $"{Strings.냒()}{aggregation.TicksCount}{Strings.냾()}{(int)aggregation.HistoryType}{Strings.넇()}";

                    break;

            // The Period is written through string interpolation, so its text form is what later
            // lookups and Period.TryParse in GetHistoryDescriptions must read back.
            case HistoryAggregationTime aggregation:
                    query =
                        $"{Strings.넊()}{Strings.넑()}" +
                        $"{Strings.냃()}{Strings.낵()}{Strings.냾()}{Strings.넁()}" +
                        $"{Strings.낖()}{aggregation.Period}{Strings.넃()}{(int)aggregation.HistoryType}{Strings.넇()}";

                    break;

            // Level2 has no parameter table in this code and always throws here. InsertDescription
            // therefore succeeds for Level2 only when the fixed lookup query already returns an
            // id.
            case HistoryAggregationLevel2:
                    throw new Exception(description.Aggregation.Name + Strings.냔());

            case HistoryAggregationDomByUpdatesCount aggregation:
                    query =
                        $"{Strings.넊()}{Strings.낕()}" +
                        $"{Strings.냃()}{Strings.냪()}" +
                        $"{Strings.냦()}{aggregation.TicksCount}{Strings.냳()}";
                    
                    break;

            case HistoryAggregationDomByTime aggregation:
                    query =
                        $"{Strings.넊()}{Strings.낢()}" +
                        $"{Strings.냃()}{Strings.낵()}" +
                        $"{Strings.낖()}{aggregation.Period}{Strings.냳()}";
                    
                    break;

            case HistoryAggregationTimeStatistics aggregation:
                    query =
                        $"{Strings.넊()}{Strings.낾()}" +
                        $"{Strings.냃()}{Strings.낵()}" +
                        $"{Strings.낖()}{aggregation.Period}{Strings.냳()}";
                    
                    break;

            case HistoryAggregationVolumeProfile aggregation:
                    query =
                        $"{Strings.넊()}{Strings.낓()}" +
                        $"{Strings.냃()}{Strings.낵()}" +
                        $"{Strings.낖()}{aggregation.Period}{Strings.냳()}";
                    
                    break;
                    
            // Any aggregation type not covered above throws an exception that includes its name,
            // matching the behaviour of GetAggregationParametersId.
            default:
                    throw new Exception(Strings.낻() + description.Aggregation.Name);
        }
        
        using (var command = connection.CreateCommand(query).WithTransaction(transaction))
            command.ExecuteNonQuery();
    }

    /// <summary>
    /// Gets or creates the parameter row and then inserts a description that points to it. It does
    /// not look for an existing description first; GetDescriptionId is the lookup for that.
    /// </summary>
    internal static void 					InsertDescription					(this SQLiteConnection connection, SQLiteTransaction transaction, HistoryDescription description)
    {
        int? aggregationParametersId = connection.GetAggregationParametersId(transaction, description);

        if (aggregationParametersId == null)
        {
            connection.InsertAggregationParameters(transaction, description);
            // Reads back the id of the row just inserted. This works because the lookup filters on
            // exactly the values InsertAggregationParameters wrote.
            aggregationParametersId = connection.GetAggregationParametersId(transaction, description);
        }
        
        string query =
            $"{Strings.넊()}{Strings.낟()}{Strings.냐()}" +
            $"{Strings.넋()}{Strings.냆()}{Strings.냾()}{Strings.날()}{Strings.냾()}{Strings.남()}" +
            $"{Strings.낖()}{description.SymbolId}{Strings.냍()}{description.Aggregation.Name}{Strings.넃()}{aggregationParametersId}{Strings.넇()}";
        
        using (var command = connection.CreateCommand(query).WithTransaction(transaction))
            command.ExecuteNonQuery();
    }

    /// <summary>
    /// Deletes one description's rows from the named table within a time range. fromTicks and
    /// toTicks are DateTime.Ticks values, and the table name is inserted into the SQL text
    /// unchanged.
    /// </summary>
    internal static void 					DeleteItems							(this SQLiteConnection connection, SQLiteTransaction transaction, string table, int descriptionId, long fromTicks, long toTicks)
    {
        string query =
            $"{Strings.냉()}{table}{Strings.냐()}" +
            $"{Strings.냝()}{Strings.낰()}{Strings.났()}{descriptionId}" +
            $"{Strings.낡()}{Strings.냯()}{Strings.냰()}{fromTicks}" +
            $"{Strings.낡()}{Strings.냯()}{Strings.넆()}{toTicks}{Strings.낶()}";

        using (var command = connection.CreateCommand(query).WithTransaction(transaction))
            command.ExecuteNonQuery();
    }

    /// <summary>
    /// Reads the stored request intervals for a description. From and To are stored as raw tick
    /// counts and rebuilt as DateTime values.
    /// </summary>
    internal static List<Interval<DateTime>>			GetRequestIntervals					(this SQLiteConnection connection, SQLiteTransaction transaction, int descriptionId)
    {
        var intervals = new List<Interval<DateTime>>();

        string query = $"{Strings.냨()}{Strings.낺()}{Strings.냇()}{Strings.낰()}{Strings.났()}{descriptionId}{Strings.낶()}";

        using (var command = connection.CreateCommand(query).WithTransaction(transaction))
        using (var reader = command.ExecuteReader())
        {
            foreach (DbDataRecord record in reader)
            {
                long fromTicks = (long)record[Strings.낚()];
                long toTicks = (long)record[Strings.냸()];
                
                // The DateTime kind is not stored, so every value is read back as UTC. For
                // example, a stored value of 638000000000000000 becomes new
                // DateTime(638000000000000000, DateTimeKind.Utc) even if it was written from a
                // local time.
                intervals.Add(new Interval<DateTime>(new DateTime(fromTicks, DateTimeKind.Utc), new DateTime(toTicks, DateTimeKind.Utc)));
            }

            return intervals;
        }
    }

    /// <summary>
    /// Inserts one row per interval, writing only From.Ticks and To.Ticks, so the DateTime kind is
    /// lost. An empty sequence runs no commands.
    /// </summary>
    internal static void 					InsertRequestIntervals				(this SQLiteConnection connection, SQLiteTransaction transaction, int descriptionId, IEnumerable<Interval<DateTime>> intervals)
    {
        foreach (var interval in intervals)
        {
            string query =
                $"{Strings.넊()}{Strings.낺()}{Strings.냐()}" +
                $"{Strings.냺()}{Strings.낚()}{Strings.냍()}{Strings.냸()}{Strings.넃()}{Strings.낰()}" +
                $"{Strings.냒()}{interval.From.Ticks}{Strings.냾()}{interval.To.Ticks}{Strings.냾()}{descriptionId}{Strings.넇()}";

            using var command = connection.CreateCommand(query).WithTransaction(transaction);
            command.ExecuteNonQuery();
        }
    }

    /// <summary>
    /// Removes every request interval of the description in one statement. InsertRequestIntervals
    /// can then write a replacement set.
    /// </summary>
    internal static void 					DeleteRequestIntervals				(this SQLiteConnection connection, SQLiteTransaction transaction, int descriptionId)
    {
        string query =
            $"{Strings.냉()}{Strings.낺()}" +
            $"{Strings.냇()}{Strings.낰()}{Strings.넏()}{descriptionId}";

        using var command = connection.CreateCommand(query).WithTransaction(transaction);
        command.ExecuteNonQuery();
    }

    /// <summary>
    /// Writes bars one row at a time, reusing a single command with eleven positional parameters.
    /// </summary>
    internal static void 					InsertBars							(this SQLiteConnection connection, SQLiteTransaction transaction, IList<IHistoryItem> items, int descriptionId)
    {
        // Cast forces every item to HistoryItemBar. ToList enumerates all items immediately, so a
        // non-bar item throws InvalidCastException before any row is written.
        var bars	= items.Cast<HistoryItemBar>().ToList();
        string query =
            Strings.낳();

        using (var command = connection.CreateCommand(query).WithTransaction(transaction))
        {
            // The parameters are positional, so the order in which values are assigned below must
            // match the order of the placeholders in the query.
            for (int i = 0; i < 11; ++i)
                command.Parameters.Add(new SQLiteParameter());

            foreach (HistoryItemBar bar in bars)
            {
                command.Parameters[0].Value		= bar.Open;
                command.Parameters[1].Value		= bar.High;
                command.Parameters[2].Value		= bar.Low;
                command.Parameters[3].Value		= bar.Close;
                command.Parameters[4].Value		= descriptionId;
                command.Parameters[5].Value		= bar.TicksLeft;
                command.Parameters[6].Value		= bar.Volume;
                command.Parameters[7].Value		= bar.Ticks;
                command.Parameters[8].Value		= bar.OpenInterest;
                command.Parameters[9].Value		= bar.FundingRate;
                command.Parameters[10].Value	= bar.QuoteAssetVolume;

                // Runs one insert per bar, with values overwritten in place for each bar. An empty
                // list executes nothing.
                command.ExecuteNonQuery();
            }
        }
    }

    /// <summary>
    /// Writes quotes in multi-row statements of up to ten rows with eight values each. The
    /// parameter indexing below assumes CreateCommandN(10, 8, ...) gives 80 parameters laid out row
    /// after row. Every item is written; none is filtered by type.
    /// </summary>
    internal static void 					InsertQuotes						(this SQLiteConnection connection, SQLiteTransaction transaction, IList<IHistoryItem> items, int descriptionId)
    {
        string query =
            Strings.냈();

        var command = connection.CreateCommandN(10, 8, query).WithTransaction(transaction);

        int parameterIndex = 0;

        for (int i = 0; i < items.Count; ++i)
        {
            var item = items[i];

            // Flushes the full batch at the start of items 10, 20 and so on. For example, 23
            // quotes execute the full command twice, at i = 10 and i = 20, and leave 3 rows for
            // the tail below.
            if (i != 0 && i % 10 == 0)
            {
                command.ExecuteNonQuery();
                parameterIndex = 0;
            }

            command.Parameters[parameterIndex++].Value = item[PriceType.Bid];
            command.Parameters[parameterIndex++].Value = item[PriceType.Ask];
            command.Parameters[parameterIndex++].Value = item[PriceType.BidSize];
            command.Parameters[parameterIndex++].Value = item[PriceType.AskSize];
            command.Parameters[parameterIndex++].Value = descriptionId;
            command.Parameters[parameterIndex++].Value = item.TicksLeft;
            command.Parameters[parameterIndex++].Value = (int)item[PriceType.BidTickDirection];
            command.Parameters[parameterIndex++].Value = (int)item[PriceType.AskTickDirection];
        }

        // The leftover rows go into a new command sized to exactly parameterIndex / 8 rows. The
        // old command still holds values from the previous batch after position parameterIndex, so
        // executing it again would insert those stale rows a second time. With 23 items the tail
        // is 24 parameters, which makes 3 rows.
        if (parameterIndex > 0)
        {
            var filledCommand = command;
            command = connection.CreateCommandN(parameterIndex / 8, 8, query).WithTransaction(transaction);

            // Copies only the first parameterIndex values, since the new command has exactly that
            // many parameters.
            for (int i = 0; i < command.Parameters.Count; ++i)
                command.Parameters[i].Value = filledCommand.Parameters[i].Value;
                    
            command.ExecuteNonQuery();
        }
    }

    /// <summary>
    /// Uses the same batching as InsertQuotes with eleven values per row. For example, 25 trades
    /// flush at i = 10 and i = 20, and the tail holds 55 parameters, which makes 5 rows.
    /// </summary>
    internal static void 					InsertTrades						(this SQLiteConnection connection, SQLiteTransaction transaction, IList<IHistoryItem> items, int descriptionId)
    {
        string query =
            Strings.낛();

        var command = connection.CreateCommandN(10, 11, query).WithTransaction(transaction);

        int parameterIndex = 0;

        for (int i = 0; i < items.Count; ++i)
        {
            var item = items[i];

            if (i != 0 && i % 10 == 0)
            {
                command.ExecuteNonQuery();
                parameterIndex = 0;
            }

            command.Parameters[parameterIndex++].Value = item[PriceType.Last];
            command.Parameters[parameterIndex++].Value = descriptionId;
            command.Parameters[parameterIndex++].Value = item[PriceType.Volume];
            command.Parameters[parameterIndex++].Value = item.TicksLeft;
            // Aggressor and tick direction are read through the item indexer and stored as int.
            command.Parameters[parameterIndex++].Value = (int)item[PriceType.Aggressor];
            command.Parameters[parameterIndex++].Value = (int)item[PriceType.TickDirection];
            command.Parameters[parameterIndex++].Value = item[PriceType.OpenInterest];

            // Items that do not implement IBuyerSellerData get empty buyer and seller strings
            // instead of nulls.
            var buyerSellerData = item as IBuyerSellerData;

            command.Parameters[parameterIndex++].Value = buyerSellerData != null ? buyerSellerData.Buyer : string.Empty;
            command.Parameters[parameterIndex++].Value = buyerSellerData != null ? buyerSellerData.Seller : string.Empty;

            command.Parameters[parameterIndex++].Value = item[PriceType.FundingRate];
            command.Parameters[parameterIndex++].Value = item[PriceType.QuoteAssetVolume];
        }

        if (parameterIndex > 0)
        {
            var filledCommand = command;
            command = connection.CreateCommandN(parameterIndex / 11, 11, query).WithTransaction(transaction);

            for (int i = 0; i < command.Parameters.Count; ++i)
                command.Parameters[i].Value = filledCommand.Parameters[i].Value;
                    
            command.ExecuteNonQuery();
        }
    }

    /// <summary>
    /// Writes only HistoryItemLevel2 items and skips other types without using up batch slots.
    /// Batches hold ten rows of seven values each.
    /// </summary>
    internal static void 					InsertLevel2						(this SQLiteConnection connection, SQLiteTransaction transaction, IList<IHistoryItem> items, int descriptionId)
    {
        string query =
            Strings.냫();

        var command = connection.CreateCommandN(10, 7, query).WithTransaction(transaction);

        int parameterIndex = 0;

        for (int i = 0; i < items.Count; ++i)
        {
            if ((items[i] as HistoryItemLevel2) is not {} level2)
                continue;

            // Flushes before writing when the command is full. This relies on Parameters.Count
            // being 70; for example, with 12 Level2 items the 11th triggers the flush and the last
            // two go to the tail.
            if (parameterIndex == command.Parameters.Count)
            {
                command.ExecuteNonQuery();
                parameterIndex = 0;
            }

            command.Parameters[parameterIndex++].Value = descriptionId;
            command.Parameters[parameterIndex++].Value = level2.Id;
            command.Parameters[parameterIndex++].Value = level2.TicksLeft;
            command.Parameters[parameterIndex++].Value = level2.Price;
            command.Parameters[parameterIndex++].Value = level2.Size;
            command.Parameters[parameterIndex++].Value = level2.PriceType;
            command.Parameters[parameterIndex++].Value = level2.Closed;
        }

        if (parameterIndex > 0)
        {
            var filledCommand = command;
            command = connection.CreateCommandN(parameterIndex / 7, 7, query).WithTransaction(transaction);

            for (int i = 0; i < command.Parameters.Count; ++i)
                command.Parameters[i].Value = filledCommand.Parameters[i].Value;
                    
            command.ExecuteNonQuery();
        }
    }

    /// <summary>
    /// Expands each HistoryItemDom into one row per ask level and then one row per bid level. Rows
    /// are batched by row count, not by item, so one DOM snapshot can be split across two
    /// statements.
    /// </summary>
    internal static void 					InsertDom							(this SQLiteConnection connection, SQLiteTransaction transaction, IList<IHistoryItem> items, int descriptionId)
    {
        string query =
            Strings.넀();

        var command = connection.CreateCommandN(10, 8, query).WithTransaction(transaction);

        int parameterIndex = 0;
        int rowsCount = 0;

        for (int i = 0; i < items.Count; ++i)
        {
            if ((items[i] as HistoryItemDom) is not {} dom)
                continue;

            // A fresh GUID string per snapshot links all of that snapshot's ask and bid rows as a
            // group, since they also share the snapshot's TicksLeft.
            Guid group = Guid.NewGuid();
            string groupId = group.ToString();

            foreach (var level in dom.Asks)
            {
                command.Parameters[parameterIndex++].Value = descriptionId;
                command.Parameters[parameterIndex++].Value = dom.TicksLeft;
                command.Parameters[parameterIndex++].Value = groupId;

                command.Parameters[parameterIndex++].Value = level.Id;
                command.Parameters[parameterIndex++].Value = level.TicksLeft;
                command.Parameters[parameterIndex++].Value = level.Price;
                command.Parameters[parameterIndex++].Value = level.Size;
                command.Parameters[parameterIndex++].Value = level.PriceType;

                ++rowsCount;

                // Flushes right after the tenth, twentieth and later rows are written. For
                // example, a snapshot with 6 asks and 7 bids makes 13 rows: 10 are flushed, and 3
                // rows of 24 parameters reach the tail.
                if (rowsCount % 10 == 0)
                {
                    command.ExecuteNonQuery();
                    parameterIndex = 0;
                }
            }
            
            foreach (var level in dom.Bids)
            {
                command.Parameters[parameterIndex++].Value = descriptionId;
                command.Parameters[parameterIndex++].Value = dom.TicksLeft;
                command.Parameters[parameterIndex++].Value = groupId;

                command.Parameters[parameterIndex++].Value = level.Id;
                command.Parameters[parameterIndex++].Value = level.TicksLeft;
                command.Parameters[parameterIndex++].Value = level.Price;
                command.Parameters[parameterIndex++].Value = level.Size;
                command.Parameters[parameterIndex++].Value = level.PriceType;

                ++rowsCount;

                if (rowsCount % 10 == 0)
                {
                    command.ExecuteNonQuery();
                    parameterIndex = 0;
                }
            }
        }

        // Sizes the final command to the leftover rows, for the same stale-value reason as in
        // InsertQuotes.
        if (parameterIndex > 0)
        {
            var filledCommand = command;
            command = connection.CreateCommandN(parameterIndex / 8, 8, query).WithTransaction(transaction);

            for (int i = 0; i < command.Parameters.Count; ++i)
                command.Parameters[i].Value = filledCommand.Parameters[i].Value;
                    
            command.ExecuteNonQuery();
        }
    }

    /// <summary>
    /// Writes only HistoryItemTimeStatistics items, in batches of ten rows with eight values each.
    /// A full batch is flushed before the next row is written, as in InsertLevel2.
    /// </summary>
    internal static void 					InsertTimeStatistics				(this SQLiteConnection connection, SQLiteTransaction transaction, IList<IHistoryItem> items, int descriptionId)
    {
        string query =
            Strings.냹();

        var command = connection.CreateCommandN(10, 8, query).WithTransaction(transaction);

        int parameterIndex = 0;

        for (int i = 0; i < items.Count; ++i)
        {
            if ((items[i] as HistoryItemTimeStatistics) is not {} statistics)
                continue;

            if (parameterIndex == command.Parameters.Count)
            {
                command.ExecuteNonQuery();
                parameterIndex = 0;
            }

            command.Parameters[parameterIndex++].Value = descriptionId;
            command.Parameters[parameterIndex++].Value = statistics.TicksLeft;
            command.Parameters[parameterIndex++].Value = statistics.Volume;
            command.Parameters[parameterIndex++].Value = statistics.BuyVolume;
            command.Parameters[parameterIndex++].Value = statistics.SellVolume;
            command.Parameters[parameterIndex++].Value = statistics.Trades;
            command.Parameters[parameterIndex++].Value = statistics.BuyTrades;
            command.Parameters[parameterIndex++].Value = statistics.SellTrades;
        }

        if (parameterIndex > 0)
        {
            var filledCommand = command;
            command = connection.CreateCommandN(parameterIndex / 8, 8, query).WithTransaction(transaction);

            for (int i = 0; i < command.Parameters.Count; ++i)
                command.Parameters[i].Value = filledCommand.Parameters[i].Value;
                    
            command.ExecuteNonQuery();
        }
    }

    /// <summary>
    /// Writes one row per price level of each HistoryItemVolumeProfile, with nine values per row
    /// and a flush after every tenth row. For example, two profiles with 4 levels each give 8 rows,
    /// no flush, and a tail of 72 parameters.
    /// </summary>
    internal static void 					InsertVolumeProfile					(this SQLiteConnection connection, SQLiteTransaction transaction, IList<IHistoryItem> items, int descriptionId)
    {
        string query =
            Strings.넉();

        var command = connection.CreateCommandN(10, 9, query).WithTransaction(transaction);

        int parameterIndex = 0;
        int rowsCount = 0;

        for (int i = 0; i < items.Count; ++i)
        {
            if ((items[i] as HistoryItemVolumeProfile) is not { } profile)
                continue;

            // The dictionary key is the level's price, and the value carries the volume and trade
            // counts stored beside it.
            foreach (var level in profile.PriceLevels)
            {
                command.Parameters[parameterIndex++].Value = descriptionId;
                command.Parameters[parameterIndex++].Value = profile.TicksLeft;
                command.Parameters[parameterIndex++].Value = level.Key;

                command.Parameters[parameterIndex++].Value = level.Value.Volume;
                command.Parameters[parameterIndex++].Value = level.Value.BuyVolume;
                command.Parameters[parameterIndex++].Value = level.Value.SellVolume;
                command.Parameters[parameterIndex++].Value = level.Value.Trades;
                command.Parameters[parameterIndex++].Value = level.Value.BuyTrades;
                command.Parameters[parameterIndex++].Value = level.Value.SellTrades;

                ++rowsCount;

                if (rowsCount % 10 == 0)
                {
                    command.ExecuteNonQuery();
                    parameterIndex = 0;
                }
            }
        }

        if (parameterIndex > 0)
        {
            var filledCommand = command;
            command = connection.CreateCommandN(parameterIndex / 9, 9, query).WithTransaction(transaction);

            for (int i = 0; i < command.Parameters.Count; ++i)
                command.Parameters[i].Value = filledCommand.Parameters[i].Value;
                    
            command.ExecuteNonQuery();
        }
    }

    /// <summary>
    /// Returns an open reader over the bars of one description within the interval's ticks. Callers
    /// that read by position rely on the selected column order, with time first.
    /// </summary>
    internal static SQLiteDataReader			ReadBars							(this SQLiteConnection connection, SQLiteTransaction transaction, int descriptionId, Interval<DateTime> interval)
    {
        string query =
            $"{Strings.낦()}" +
            $"{Strings.냯()}{Strings.낫()}" +
            $"{Strings.낒()}{Strings.낫()}" +
            $"{Strings.냎()}{Strings.낫()}" +
            $"{Strings.넌()}{Strings.낫()}" +
            $"{Strings.냶()}{Strings.낫()}" +
            $"{Strings.납()}{Strings.낫()}" +
            $"{Strings.낷()}{Strings.낫()}" +
            $"{Strings.냂()}{Strings.낫()}" +
            $"{Strings.낤()}{Strings.낫()}" +
            $"{Strings.냭()}{Strings.냐()}" +
            $"{Strings.낥()}{Strings.낿()}{Strings.냐()}" +
            $"{Strings.냝()}{Strings.낰()}{Strings.났()}{descriptionId}" +
            $"{Strings.낡()}{Strings.냯()}{Strings.냰()}{interval.From.Ticks}" +
            $"{Strings.낡()}{Strings.냯()}{Strings.넆()}{interval.To.Ticks}{Strings.낼()}";

        // The using declaration disposes the command when the method returns, but the reader is
        // handed back. The caller owns the reader and must dispose it before ending the
        // transaction.
        using var command = connection.CreateCommand(query).WithTransaction(transaction);
        return command.ExecuteReader();
    }

    /// <summary>
    /// Same filtering as ReadBars for quotes: time first, followed by the quote columns in the
    /// order they are listed here.
    /// </summary>
    internal static SQLiteDataReader			ReadQuotes							(this SQLiteConnection connection, SQLiteTransaction transaction, int descriptionId, Interval<DateTime> interval)
    {
        string query =
            $"{Strings.낦()}" +
            $"{Strings.냯()}{Strings.낫()}" +
            $"{Strings.넎()}{Strings.낫()}" +
            $"{Strings.냤()}{Strings.낫()}" +
            $"{Strings.냡()}{Strings.낫()}" +
            $"{Strings.낙()}{Strings.낫()}" +
            $"{Strings.낗()}{Strings.낫()}" +
            $"{Strings.냕()}{Strings.냐()}" +
            $"{Strings.낥()}{Strings.냣()}{Strings.냐()}" +
            $"{Strings.냝()}{Strings.낰()}{Strings.났()}{descriptionId}" +
            $"{Strings.낡()}{Strings.냯()}{Strings.냰()}{interval.From.Ticks}" +
            $"{Strings.낡()}{Strings.냯()}{Strings.넆()}{interval.To.Ticks}{Strings.낶()}";

        using var command = connection.CreateCommand(query).WithTransaction(transaction);
        return command.ExecuteReader();
    }

    /// <summary>
    /// Same filtering as ReadBars for trades. The selected columns include the ones that migrations
    /// 2 to 6 add, so the schema must be migrated before this runs.
    /// </summary>
    internal static SQLiteDataReader			ReadTrades							(this SQLiteConnection connection, SQLiteTransaction transaction, int descriptionId, Interval<DateTime> interval)
    {
        string query =
            $"{Strings.낦()}" +
            $"{Strings.냯()}{Strings.낫()}" +
            $"{Strings.냼()}{Strings.낫()}" +
            $"{Strings.납()}{Strings.낫()}" +
            $"{Strings.넄()}{Strings.낫()}" +
            $"{Strings.냮()}{Strings.낫()}" +
            $"{Strings.냂()}{Strings.낫()}" +
            $"{Strings.냴()}{Strings.낫()}" +
            $"{Strings.냄()}{Strings.낫()}" +
            $"{Strings.낤()}{Strings.낫()}" +
            $"{Strings.냭()}{Strings.냐()}" +
            $"{Strings.낥()}{Strings.냞()}{Strings.냐()}" +
            $"{Strings.냝()}{Strings.낰()}{Strings.났()}{descriptionId}" +
            $"{Strings.낡()}{Strings.냯()}{Strings.냰()}{interval.From.Ticks}" +
            $"{Strings.낡()}{Strings.냯()}{Strings.넆()}{interval.To.Ticks}{Strings.낶()}";

        using var command = connection.CreateCommand(query).WithTransaction(transaction);
        return command.ExecuteReader();
    }

    /// <summary>
    /// Level2 rows select one column before time, so position-based readers see time at index 1 and
    /// not at index 0.
    /// </summary>
    internal static SQLiteDataReader			ReadLevel2							(this SQLiteConnection connection, SQLiteTransaction transaction, int descriptionId, Interval<DateTime> interval)
    {
        string query =
            $"{Strings.낦()}" +
            $"{Strings.냥()}{Strings.낫()}" +
            $"{Strings.냯()}{Strings.낫()}" +
            $"{Strings.냼()}{Strings.낫()}" +
            $"{Strings.냽()}{Strings.낫()}" +
            $"{Strings.낝()}{Strings.낫()}" +
            $"{Strings.낹()}{Strings.냐()}" +
            $"{Strings.낥()}{Strings.내()}{Strings.냐()}" +
            $"{Strings.냝()}{Strings.낰()}{Strings.났()}{descriptionId}" +
            $"{Strings.낡()}{Strings.냯()}{Strings.냰()}{interval.From.Ticks}" +
            $"{Strings.낡()}{Strings.냯()}{Strings.넆()}{interval.To.Ticks}{Strings.낶()}";

        using var command = connection.CreateCommand(query).WithTransaction(transaction);
        return command.ExecuteReader();
    }

    /// <summary>
    /// DOM rows are returned flat, one per level. Callers regroup them into snapshots using the
    /// group column written by InsertDom.
    /// </summary>
    internal static SQLiteDataReader			ReadDom								(this SQLiteConnection connection, SQLiteTransaction transaction, int descriptionId, Interval<DateTime> interval)
    {
        string query =
            $"{Strings.낦()}" +
            $"{Strings.낯()}{Strings.낫()}" +
            $"{Strings.냯()}{Strings.낫()}" +
            $"{Strings.냥()}{Strings.낫()}" +
            $"{Strings.낪()}{Strings.낫()}" +
            $"{Strings.냼()}{Strings.낫()}" +
            $"{Strings.냽()}{Strings.낫()}" +
            $"{Strings.낝()}{Strings.냐()}" +
            $"{Strings.낥()}{Strings.낱()}{Strings.냐()}" +
            $"{Strings.냝()}{Strings.낰()}{Strings.났()}{descriptionId}" +
            $"{Strings.낡()}{Strings.냯()}{Strings.냰()}{interval.From.Ticks}" +
            $"{Strings.낡()}{Strings.냯()}{Strings.넆()}{interval.To.Ticks}{Strings.낶()}";

        using var command = connection.CreateCommand(query).WithTransaction(transaction);
        return command.ExecuteReader();
    }

    /// <summary>
    /// Selects time followed by the volume and trade columns written by InsertTimeStatistics.
    /// </summary>
    internal static SQLiteDataReader			ReadTimeStatistics					(this SQLiteConnection connection, SQLiteTransaction transaction, int descriptionId, Interval<DateTime> interval)
    {
        string query =
            $"{Strings.낦()}" +
            $"{Strings.냯()}{Strings.낫()}" +
            $"{Strings.납()}{Strings.낫()}" +
            $"{Strings.냓()}{Strings.낫()}" +
            $"{Strings.냷()}{Strings.낫()}" +
            $"{Strings.냌()}{Strings.낫()}" +
            $"{Strings.냊()}{Strings.낫()}" +
            $"{Strings.냛()}{Strings.냐()}" +
            $"{Strings.낥()}{Strings.낧()}{Strings.냐()}" +
            $"{Strings.냝()}{Strings.낰()}{Strings.났()}{descriptionId}" +
            $"{Strings.낡()}{Strings.냯()}{Strings.냰()}{interval.From.Ticks}" +
            $"{Strings.낡()}{Strings.냯()}{Strings.넆()}{interval.To.Ticks}{Strings.낶()}";

        using var command = connection.CreateCommand(query).WithTransaction(transaction);
        return command.ExecuteReader();
    }

    /// <summary>
    /// Selects time, the price-level column and the volume and trade columns, one row per level as
    /// InsertVolumeProfile wrote them.
    /// </summary>
    internal static SQLiteDataReader			ReadVolumeProfile					(this SQLiteConnection connection, SQLiteTransaction transaction, int descriptionId, Interval<DateTime> interval)
    {
        string query =
            $"{Strings.낦()}" +
            $"{Strings.냯()}{Strings.낫()}" +
            $"{Strings.냼()}{Strings.낫()}" +
            $"{Strings.납()}{Strings.낫()}" +
            $"{Strings.냓()}{Strings.낫()}" +
            $"{Strings.냷()}{Strings.낫()}" +
            $"{Strings.냌()}{Strings.낫()}" +
            $"{Strings.냊()}{Strings.낫()}" +
            $"{Strings.냛()}{Strings.냐()}" +
            $"{Strings.낥()}{Strings.냲()}{Strings.냐()}" +
            $"{Strings.냝()}{Strings.낰()}{Strings.났()}{descriptionId}" +
            $"{Strings.낡()}{Strings.냯()}{Strings.냰()}{interval.From.Ticks}" +
            $"{Strings.낡()}{Strings.냯()}{Strings.넆()}{interval.To.Ticks}{Strings.낶()}";

        using var command = connection.CreateCommand(query).WithTransaction(transaction);
        return command.ExecuteReader();
    }

    /// <summary>
    /// Counts a description's rows in the named table. The table name is inserted into the SQL text
    /// unchanged.
    /// </summary>
    internal static int						GetItemsCount						(this SQLiteConnection connection, SQLiteTransaction transaction, string table, int descriptionId)
    {
        string query =
            $"{Strings.넂()}{table}" +
            $"{Strings.냇()}{Strings.낰()}{Strings.났()}{descriptionId}{Strings.낶()}";

        using var command = connection.CreateCommand(query).WithTransaction(transaction);
        
        // A null scalar becomes 0. A count such as 1500L is narrowed to 1500.
        return (int?)(long?)command.ExecuteScalar() ?? default;
    }

    /// <summary>
    /// Runs the migrations numbered above fromVersion up to and including toVersion, in ascending
    /// order. Versions without an entry are skipped, and nothing runs when fromVersion is at least
    /// toVersion. For example, going from 5 to 8 runs 6, 7 and 8.
    /// </summary>
    internal static void					Migrate								(this SQLiteConnection connection, SQLiteTransaction transaction, int fromVersion, int toVersion)
    {
        for (int version = fromVersion + 1; version <= toVersion; ++version)
        {
            if (Migrations.TryGetValue(version, out var migration))
                migration(connection, transaction);
        }
    }

    /// <summary>
    /// Maps each schema version to the step that upgrades a database from the previous version to
    /// that one. Version 1 has no entry.
    /// </summary>
    private static readonly Dictionary<int, MigrationAction> Migrations	= new Dictionary<int, MigrationAction>
    {
        [2]										= (connection, transaction) =>
        {
            // Version 2 adds the last two quote columns and one trade column, all of which
            // CreateTables already defines.
            using (var command = connection.AddTableColumn(Strings.냣(), Strings.낗(), Strings.낣()).WithTransaction(transaction))
                command.ExecuteNonQuery();

            using (var command = connection.AddTableColumn(Strings.냣(), Strings.냕(), Strings.낣()).WithTransaction(transaction))
                command.ExecuteNonQuery();

            using (var command = connection.AddTableColumn(Strings.냞(), Strings.냮(), Strings.낣()).WithTransaction(transaction))
                command.ExecuteNonQuery();
        },
        [3]										= (connection, transaction) =>
        {
            // Version 3 adds the same column to the bar and trade tables.
            using (var command = connection.AddTableColumn(Strings.낿(), Strings.냂(), Strings.낭()).WithTransaction(transaction))
                command.ExecuteNonQuery();

            using (var command = connection.AddTableColumn(Strings.냞(), Strings.냂(), Strings.낭()).WithTransaction(transaction))
                command.ExecuteNonQuery();
        },
        [4]										= (connection, transaction) =>
        {
            // Version 4 adds two more trade columns.
            using (var command = connection.AddTableColumn(Strings.냞(), Strings.냴(), Strings.냖()).WithTransaction(transaction))
                command.ExecuteNonQuery();

            using (var command = connection.AddTableColumn(Strings.냞(), Strings.냄(), Strings.냖()).WithTransaction(transaction))
                command.ExecuteNonQuery();
        },
        [5]										= (connection, transaction) =>
        {
            // Version 5 adds one column to both the bar and trade tables. Version 6 below adds
            // another column to both.
            using (var command = connection.AddTableColumn(Strings.낿(), Strings.낤(), Strings.낭()).WithTransaction(transaction))
                command.ExecuteNonQuery();

            using (var command = connection.AddTableColumn(Strings.냞(), Strings.낤(), Strings.낭()).WithTransaction(transaction))
                command.ExecuteNonQuery();
        },
        [6]										= (connection, transaction) =>
        {
            using (var command = connection.AddTableColumn(Strings.낿(), Strings.냭(), Strings.낭()).WithTransaction(transaction))
                command.ExecuteNonQuery();

            using (var command = connection.AddTableColumn(Strings.냞(), Strings.냭(), Strings.낭()).WithTransaction(transaction))
                command.ExecuteNonQuery();
        },
        [7]										= CreateLevel2Tables,
        [8]										= (connection, transaction) =>
        {
            // Version 8 moves descriptions from legacy period and storage-type columns to the
            // aggregation-name and parameter-id scheme. It first creates the parameter tables and
            // the two new columns, then rewrites every row, and finally drops the legacy columns.
            CreateAggregationParametersTables(connection, transaction);

            using (var command = connection.AddTableColumn(Strings.낟(), Strings.날(), Strings.냘()).WithTransaction(transaction))
                command.ExecuteNonQuery();

            using (var command = connection.AddTableColumn(Strings.낟(), Strings.남(), Strings.낣()).WithTransaction(transaction))
                command.ExecuteNonQuery();

            // Reads the existing description rows together with the two legacy columns that are
            // dropped at the end of this step. The reader is closed before those columns are
            // dropped.
            using (var descriptionsCommand = connection.CreateCommand(Strings.낒넑()).WithTransaction(transaction))
            using (var descriptionsReader = descriptionsCommand.ExecuteReader())
            {
                foreach (DbDataRecord record in descriptionsReader)
                {
                    var symbolId = (string)record[Strings.냆()];
                    Period.TryParse((string)record[Strings.낵()], out Period period);
                    // The legacy type is stored as an integer. Its numeric value is kept and
                    // reinterpreted as HistoryType in the default case.
                    var storageType = (LegacyStorageType)(int)(long)record[Strings.넁()];

                    HistoryAggregation aggregation;

                    switch (storageType)
                    {
                        case LegacyStorageType.낒낒냠:
                            aggregation = new HistoryAggregationLevel2();
                            break;

                        case LegacyStorageType.낒낒낔:
                            // For the DOM storage type, a tick-based period becomes an update
                            // count equal to its multiplier, and any other period becomes a
                            // time-based DOM aggregation.
                            if (period.BasePeriod == BasePeriod.Tick)
                                aggregation = new HistoryAggregationDomByUpdatesCount(period.PeriodMultiplier);
                            else
                                aggregation = new HistoryAggregationDomByTime(period);
                            break;

                        default:
                            var historyType = (HistoryType)storageType;

                            // For all other types, a tick period with multiplier 1 becomes
                            // HistoryAggregationTick. A tick period with multiplier 100 becomes
                            // HistoryAggregationTickBars(100, type), and any non-tick period
                            // becomes HistoryAggregationTime.
                            if (period.BasePeriod == BasePeriod.Tick)
                            {
                                if (period.PeriodMultiplier == 1)
                                    aggregation = new HistoryAggregationTick(historyType);
                                else
                                    aggregation = new HistoryAggregationTickBars(period.PeriodMultiplier, historyType);
                            }
                            else
                                aggregation = new HistoryAggregationTime(period, historyType);
                            break;
                    }

                    var description = new HistoryDescription(symbolId, aggregation);
                    // Reuses an existing parameter row when one matches, so legacy rows with equal
                    // aggregations share a single parameter id.
                    int? aggregationParametersId = connection.GetAggregationParametersId(transaction, description);

                    if (aggregationParametersId == null)
                    {
                        connection.InsertAggregationParameters(transaction, description);
                        aggregationParametersId = connection.GetAggregationParametersId(transaction, description);
                    }

                    // Fills the two columns added at the start of this step with the new
                    // aggregation name and parameter id.
                    string query =
                        $"{Strings.낒낵()}{Strings.낟()}{Strings.낒났()}" +
                        $"{Strings.날()}{Strings.났()}{description.Aggregation.Name}{Strings.넃()}" +
                        $"{Strings.남()}{Strings.넏()}{aggregationParametersId}";

                    using (var command = connection.CreateCommand(query).WithTransaction(transaction))
                        command.ExecuteNonQuery();
                }
            }

            // Drops the legacy period and storage-type columns. This must come after the loop,
            // because the loop reads them.
            using (var command = connection.DropTableColumn(Strings.낟(), Strings.낵()).WithTransaction(transaction))
                command.ExecuteNonQuery();

            using (var command = connection.DropTableColumn(Strings.낟(), Strings.넁()).WithTransaction(transaction))
                command.ExecuteNonQuery();
        },
        [9]										= CreateTimeStatisticsTables,
        [10]									= CreateVolumeProfileTables
    };

    /// <summary>
    /// Creates the Level2 table read by ReadLevel2 and the DOM table read by ReadDom. Each gets an
    /// index on the description-id and time columns used by the range filters. CreateTables and
    /// migration 7 both call this method.
    /// </summary>
    private static void 					CreateLevel2Tables					(SQLiteConnection connection, SQLiteTransaction transaction)
    {
        using (var command = connection.CreateTable(Strings.내(), new Dictionary<string, string>
        {
            [Strings.낰()] = Strings.낣(),
            [Strings.냥()] = Strings.냘(),
            [Strings.냯()] = Strings.냬(),
            [Strings.냼()] = Strings.낭(),
            [Strings.냽()] = Strings.낭(),
            [Strings.낝()] = Strings.낣(),
            [Strings.낹()] = Strings.냏()
                
        }, null, Strings.너()).WithTransaction(transaction))
            command.ExecuteNonQuery();
        
        using (var command = connection.CreateIndex(Strings.널(), Strings.내(), new[] { Strings.낰(), Strings.냯() }).WithTransaction(transaction))
            command.ExecuteNonQuery();
            
        // DOM table with an extra group column, so that the rows of one snapshot can be tied
        // together as InsertDom writes them.
        using (var command = connection.CreateTable(Strings.낱(), new Dictionary<string, string>
        {
            [Strings.낰()] = Strings.낣(),
            [Strings.낯()] = Strings.냘(),
            [Strings.냯()] = Strings.냬(),
            [Strings.냥()] = Strings.냘(),
            [Strings.낪()] = Strings.냬(),
            [Strings.냼()] = Strings.낭(),
            [Strings.냽()] = Strings.낭(),
            [Strings.낝()] = Strings.낣()
        }, null, Strings.너()).WithTransaction(transaction))
            command.ExecuteNonQuery();
        
        using (var command = connection.CreateIndex(Strings.냢(), Strings.낱(), new[] { Strings.낰(), Strings.냯() }).WithTransaction(transaction))
            command.ExecuteNonQuery();
    }

    /// <summary>
    /// Creates five parameter tables whose columns are exactly the values that
    /// GetAggregationParametersId filters on: HistoryType for tick, count and HistoryType for tick
    /// bars, period and HistoryType for time, count for DOM by updates, and period for DOM by time.
    /// The commands stay alive until the method returns.
    /// </summary>
    private static void						CreateAggregationParametersTables	(SQLiteConnection connection, SQLiteTransaction transaction)
    {
        using var tickCommand = connection.CreateTable(Strings.냚(), new Dictionary<string, string>
        {
            [Strings.넁()] = Strings.낣()
        }, null, Strings.너()).WithTransaction(transaction);

        tickCommand.ExecuteNonQuery();

        using var tickBarsCommand = connection.CreateTable(Strings.냧(), new Dictionary<string, string>
        {
            [Strings.냪()] = Strings.낣(),
            [Strings.넁()] = Strings.낣()
        }, null, Strings.너()).WithTransaction(transaction);

        tickBarsCommand.ExecuteNonQuery();

        using var timeCommand = connection.CreateTable(Strings.넑(), new Dictionary<string, string>
        {
            [Strings.낵()] = Strings.냘(),
            [Strings.넁()] = Strings.낣()

        }, null, Strings.너()).WithTransaction(transaction);

        timeCommand.ExecuteNonQuery();

        using var domByUpdatesCountCommand = connection.CreateTable(Strings.낕(), new Dictionary<string, string>
        {
            [Strings.냪()] = Strings.낣()
        }, null, Strings.너()).WithTransaction(transaction);

        domByUpdatesCountCommand.ExecuteNonQuery();

        using var domByTimeCommand = connection.CreateTable(Strings.낢(), new Dictionary<string, string>
        {
            [Strings.낵()] = Strings.냘()
        }, null, Strings.너()).WithTransaction(transaction);

        domByTimeCommand.ExecuteNonQuery();
    }

    /// <summary>
    /// Creates the period-only parameter table used by the time-statistics branches and the data
    /// table read by ReadTimeStatistics. The data table's eight columns take InsertTimeStatistics'
    /// eight values per row.
    /// </summary>
    private static void 					CreateTimeStatisticsTables			(SQLiteConnection connection, SQLiteTransaction transaction)
    {
        using (var parametersCommand = connection.CreateTable(Strings.낾(), new Dictionary<string, string>
        {
            [Strings.낵()] = Strings.냘()
        }, null, Strings.너()).WithTransaction(transaction))
            parametersCommand.ExecuteNonQuery();

        using (var command = connection.CreateTable(Strings.낧(), new Dictionary<string, string>
        {
            [Strings.낰()] = Strings.낣(),
            [Strings.냯()] = Strings.냬(),
            [Strings.납()] = Strings.낭(),
            [Strings.냓()] = Strings.낭(),
            [Strings.냷()] = Strings.낭(),
            [Strings.냌()] = Strings.낣(),
            [Strings.냊()] = Strings.낣(),
            [Strings.냛()] = Strings.낣()
        }, null, Strings.너()).WithTransaction(transaction))
            command.ExecuteNonQuery();
    }

    /// <summary>
    /// Reached only through migration 10. It creates the period-only parameter table for volume
    /// profiles and the nine-column table that InsertVolumeProfile fills one price level per row.
    /// </summary>
    private static void 					CreateVolumeProfileTables			(SQLiteConnection connection, SQLiteTransaction transaction)
    {
        using (var parametersCommand = connection.CreateTable(Strings.낓(), new Dictionary<string, string>
        {
            [Strings.낵()] = Strings.냘()
        }, null, Strings.너()).WithTransaction(transaction))
            parametersCommand.ExecuteNonQuery();

        using (var command = connection.CreateTable(Strings.냲(), new Dictionary<string, string>
        {
            [Strings.낰()] = Strings.낣(),
            [Strings.냯()] = Strings.냬(),
            [Strings.냼()] = Strings.낭(),
            [Strings.납()] = Strings.낭(),
            [Strings.냓()] = Strings.낭(),
            [Strings.냷()] = Strings.낭(),
            [Strings.냌()] = Strings.낣(),
            [Strings.냊()] = Strings.낣(),
            [Strings.냛()] = Strings.낣()
        }, null, Strings.너()).WithTransaction(transaction))
            command.ExecuteNonQuery();
    }
}

// The topics' common base and factory (absent), written from its caller ExcelConnection: a connect message's
// Strings, as the RTD formula gives them, pick the topic. The kind names are the part's own TopicKind names and the
// field names those of the part's topic classes (the program's texts are not in the repository):
//   Quote:     [0] "Quote", [1] symbol id, [2] field (Bid, Ask, BidSize, AskSize, Last, LastSize, LastDateTime, High,
//              Change, ChangePercentage, AskLevelPrice, AskLevelSize, and for options IV, Delta, Gamma, Theta, Vega,
//              Rho; empty = Last), [3] connection name (empty: the one connection that has the symbol), [4] book
//              level of AskLevelPrice/AskLevelSize (0 = best);
//   Table:     [0] "Table", [1] unused, [2] table provider id, [3] row, [4] column (as 007's TablePlugin writes its
//              cells' formulas);
//   Heartbeat: [0] "Heartbeat".
// A request that can't be served throws ArgumentException, which ExcelConnection sends back as the cell's text.
using System.Collections.Concurrent;
using TradingPlatform.RTD.Internal;
using TradingPlatform.RTD.Protocol;

namespace TradingPlatform.RTD.Server;

internal abstract class RtdTopic : IDisposable
{
    public abstract void Dispose();

    public static RtdTopic Create(RtdMessageDataConnect message, Action<RtdMessageDataBase> sender, ConcurrentDictionary<string, IRTDTableDataProvider> dataProviders)
    {
        string kindText = message.Strings.ElementAtOrDefault(0);
        if (!Enum.TryParse(kindText, true, out TopicKind kind))
            kind = TopicKind.Undefined;

        switch (kind)
        {
            case TopicKind.Quote:
            {
                string symbolId = message.Strings.ElementAtOrDefault(1);
                if (string.IsNullOrEmpty(symbolId))
                    throw new ArgumentException("Symbol is not specified");
                string field = message.Strings.ElementAtOrDefault(2);
                if (string.IsNullOrEmpty(field))
                    field = "Last";
                string connectionName = message.Strings.ElementAtOrDefault(3);
                int topicId = message.TopicId;

                switch (field.ToLowerInvariant())
                {
                    case "bid": return new BidDataTopic(topicId, sender, symbolId, connectionName);
                    case "ask": return new AskDataTopic(topicId, sender, symbolId, connectionName);
                    case "bidsize": return new BidSizeDataTopic(topicId, sender, symbolId, connectionName);
                    case "asksize": return new AskSizeDataTopic(topicId, sender, symbolId, connectionName);
                    case "last": return new LastDataTopic(topicId, sender, symbolId, connectionName);
                    case "lastsize": return new LastSizeDataTopic(topicId, sender, symbolId, connectionName);
                    case "lastdatetime": return new LastDateTimeDataTopic(topicId, sender, symbolId, connectionName);
                    case "high": return new HighDataTopic(topicId, sender, symbolId, connectionName);
                    case "change": return new ChangeDataTopic(topicId, sender, symbolId, connectionName);
                    case "changepercentage": return new ChangePercentageDataTopic(topicId, sender, symbolId, connectionName);
                    case "asklevelprice": return new AskLevelPriceDataTopic(topicId, sender, symbolId, ParseLevel(message), connectionName);
                    case "asklevelsize": return new AskLevelSizeDataTopic(topicId, sender, symbolId, ParseLevel(message), connectionName);
                    case "iv": return new GreekDataTopic(topicId, sender, symbolId, connectionName, GreekType.IV);
                    case "delta": return new GreekDataTopic(topicId, sender, symbolId, connectionName, GreekType.Delta);
                    case "gamma": return new GreekDataTopic(topicId, sender, symbolId, connectionName, GreekType.Gamma);
                    case "theta": return new GreekDataTopic(topicId, sender, symbolId, connectionName, GreekType.Theta);
                    case "vega": return new GreekDataTopic(topicId, sender, symbolId, connectionName, GreekType.Vega);
                    case "rho": return new GreekDataTopic(topicId, sender, symbolId, connectionName, GreekType.Rho);
                }
                throw new ArgumentException($"Unknown field '{field}'");
            }
            case TopicKind.Table:
            {
                string providerId = message.Strings.ElementAtOrDefault(2);
                if (string.IsNullOrEmpty(providerId) || !dataProviders.ContainsKey(providerId))
                    throw new ArgumentException("Table is not broadcast");
                if (!int.TryParse(message.Strings.ElementAtOrDefault(3), out int row))
                    throw new ArgumentException("Row is not a number");
                if (!int.TryParse(message.Strings.ElementAtOrDefault(4), out int column))
                    throw new ArgumentException("Column is not a number");
                return new TableCellTopic(message.TopicId, sender, row, column, providerId);
            }
            case TopicKind.Heartbeat:
                return new HeartbeatTopic(message.TopicId, sender);
        }
        throw new ArgumentException($"Unknown topic type '{kindText}'");
    }

    private static int ParseLevel(RtdMessageDataConnect message)
    {
        string levelText = message.Strings.ElementAtOrDefault(4);
        if (!int.TryParse(levelText, out int level) || level < 0)
            throw new ArgumentException($"Wrong level '{levelText}'");
        return level;
    }
}

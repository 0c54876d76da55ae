using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.RTD;
using TradingPlatform.RTD.Protocol;
using RtdProviders;

namespace RTD.Tests;

public class RtdServerTests
{
    /// <summary>A broadcast table (as 007's TablePlugin is): its ticks make the subscribers pull a snapshot.</summary>
    private sealed class TestTable : IRTDTableDataProvider
    {
        public readonly Dictionary<(int, int), (object, string, Type)> Cells = new();
        public event Action RTDUpdateTimerTick;

        public RTDTableSnapshot GetTableSnapshot(int[] rows, int[] columns)
        {
            var snapshot = new RTDTableSnapshot();
            foreach (var row in rows)
                foreach (var column in columns)
                    if (this.Cells.TryGetValue((row, column), out var cell))
                        snapshot.AddValue(row, column, cell);
            return snapshot;
        }

        public void Tick() => this.RTDUpdateTimerTick?.Invoke();
    }

    [Fact]
    public void SymbolField_SendsValueAtConnect_ThenOnEachQuote()
    {
        using var excel = new ExcelSide();
        string symbol = ExcelSide.AddSymbol(1.25, 1.5);

        excel.Connect(7, 낖.냶, symbol, 낖.냂, ExcelSide.Market.Name);
        Assert.Equal(1.25, Assert.IsType<RtdMessageDataUpdate<double>>(excel.Next(7)).Data);

        ExcelSide.Vendor.Push(new Quote(symbol, 1.3, 1, 1.55, 2, DateTime.UtcNow));
        Assert.Equal(1.3, Assert.IsType<RtdMessageDataUpdate<double>>(excel.Next(7)).Data);
    }

    [Fact]
    public void TableCell_SendsProviderValuesOnTick()
    {
        using var excel = new ExcelSide();
        var table = new TestTable();
        table.Cells[(2, 3)] = (42.5, "42.50", typeof(double));
        table.Cells[(2, 4)] = ("EURUSD", "EURUSD", typeof(string));
        excel.DataProviders["table-1"] = table;

        excel.Connect(1, 낖.냬, "", "table-1", "2", "3");
        excel.Connect(2, 낖.냬, "", "table-1", "2", "4");
        Thread.Sleep(300);
        table.Tick();
        Assert.Equal(42.5, Assert.IsType<RtdMessageDataUpdate<double>>(excel.Next(1)).Data);
        Assert.Equal("EURUSD", Assert.IsType<RtdMessageDataUpdate<string>>(excel.Next(2)).Data);

        table.Cells[(2, 3)] = (43.0, "43.00", typeof(double));
        table.Tick();
        Assert.Equal(43.0, Assert.IsType<RtdMessageDataUpdate<double>>(excel.Next(1)).Data);
    }

    [Fact]
    public void AskLevel_ReadsTheAggregatedBook()
    {
        using var excel = new ExcelSide();
        string symbol = ExcelSide.AddSymbol(10, 11);
        excel.Connect(3, 낖.냎, symbol, 낖.냭, "1", "");
        Assert.True(double.IsNaN(Assert.IsType<RtdMessageDataUpdate<double>>(excel.Next(3)).Data));

        var book = new DOMQuote(symbol, DateTime.UtcNow)
        {
            Asks = new List<Level2Quote>
            {
                new(QuotePriceType.Ask, symbol, "a", 11.2, 5, DateTime.UtcNow),
                new(QuotePriceType.Ask, symbol, "b", 11.0, 1, DateTime.UtcNow),
                new(QuotePriceType.Ask, symbol, "c", 11.1, 3, DateTime.UtcNow),
            },
            Bids = new List<Level2Quote>()
        };
        ExcelSide.Vendor.Push(book);
        Assert.Equal(11.1, Assert.IsType<RtdMessageDataUpdate<double>>(excel.Next(3)).Data);
    }

    [Fact]
    public void UnknownSymbolOrTable_AnswersWithErrorText()
    {
        using var excel = new ExcelSide();
        excel.Connect(4, 낖.냶, "NO-SUCH-SYMBOL", 낖.냂, ExcelSide.Market.Name);
        Assert.Equal("{SymbolNotFoundPrefix}NO-SUCH-SYMBOL{SymbolNotFoundSuffix}", Assert.IsType<RtdMessageDataUpdate<string>>(excel.Next(4)).Data);

        excel.Connect(5, 낖.냬, "", "not-broadcast", "0", "0");
        Assert.IsType<RtdMessageDataUpdate<string>>(excel.Next(5));
    }

    [Fact]
    public void DisconnectedTopic_GetsNoMoreUpdates()
    {
        using var excel = new ExcelSide();
        string symbol = ExcelSide.AddSymbol(2, 3);
        excel.Connect(6, 낖.냶, symbol, 낖.냭, "");
        Assert.Equal(3, Assert.IsType<RtdMessageDataUpdate<double>>(excel.Next(6)).Data);

        excel.Send(new RtdMessageDataDisconnect { TopicId = 6 });
        Thread.Sleep(300);
        ExcelSide.Vendor.Push(new Quote(symbol, 2.1, 1, 3.1, 2, DateTime.UtcNow));
        Assert.Null(excel.Next(6, 500));
    }

    [Fact]
    public void SocketDisconnectMessage_EndsTheConnection()
    {
        using var excel = new ExcelSide();
        var ended = new ManualResetEventSlim();
        excel.Server.Disconnected += _ => ended.Set();
        Assert.True(excel.HeartBeats.Wait(60000));
        excel.Send(new RtdMessageSocketDisconnect());
        Assert.True(ended.Wait(60000));
    }

    [Fact]
    public void NamedConnectionReconnects_TopicIsMadeAgain()
    {
        using var excel = new ExcelSide();
        string symbol = ExcelSide.AddSymbol(5, 6);
        excel.Connect(8, 낖.냶, symbol, 낖.냣, ExcelSide.Market.Name);
        Assert.Equal(1, Assert.IsType<RtdMessageDataUpdate<double>>(excel.Next(8)).Data);

        ExcelSide.Market.Disconnect();
        ExcelSide.Market.Connect();
        Assert.True(ExcelSide.Market.Connected);
        Assert.IsType<RtdMessageDataUpdate<double>>(excel.Next(8));
    }

    // Fault: a book topic names its connection fifth (after the level) and was looked up fourth, so not made again.
    [Fact]
    public void NamedConnectionReconnects_BookTopicIsMadeAgain()
    {
        using var excel = new ExcelSide();
        string symbol = ExcelSide.AddSymbol(5, 6);
        excel.Connect(11, 낖.냎, symbol, 낖.냂, "0", ExcelSide.Market.Name);
        Assert.IsType<RtdMessageDataUpdate<double>>(excel.Next(11));

        ExcelSide.Market.Disconnect();
        ExcelSide.Market.Connect();
        Assert.True(ExcelSide.Market.Connected);
        Assert.IsType<RtdMessageDataUpdate<double>>(excel.Next(11));
    }

    [Fact]
    public void OptionGreeks_FromTheOptionAndItsUnderlier()
    {
        using var excel = new ExcelSide();
        string underlier = ExcelSide.AddSymbol(99.9, 100.1);
        ExcelSide.Vendor.Push(new Last(underlier, 100, 1, DateTime.UtcNow));
        string option = "O" + underlier;
        ExcelSide.Vendor.AddSymbol(new MessageSymbol(option)
        {
            Name = option, SymbolType = SymbolType.Option, OptionType = OptionType.Call, StrikePrice = 100,
            ExpirationDate = DateTime.UtcNow.AddDays(365), UnderlierId = underlier, HistoryType = HistoryType.BidAsk
        });
        // The Black-Scholes value of this call at 20 % volatility, no rates.
        ExcelSide.Vendor.Push(new Quote(option, 7.9656, 1, 8.1, 1, DateTime.UtcNow));
        ExcelSide.WaitFor(() => ExcelSide.Market.BusinessObjects.GetSymbol(option)?.Bid == 7.9656 && ExcelSide.Market.BusinessObjects.GetSymbol(underlier).Last == 100);

        excel.Connect(9, 낖.냶, option, 낖.낺, "");
        excel.Connect(10, 낖.냶, option, 낖.냄, "");
        Assert.Equal(0.2, Assert.IsType<RtdMessageDataUpdate<double>>(excel.Next(9)).Data, 3);
        Assert.Equal(0.5398, Assert.IsType<RtdMessageDataUpdate<double>>(excel.Next(10)).Data, 3);
    }
}

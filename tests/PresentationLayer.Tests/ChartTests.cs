using EmulatorBasedHelper;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace PresentationLayer.Tests;

/// <summary>The chart's command processor (undo/redo) and the replay's depth quote synthesis from history bars.</summary>
public class ChartTests
{
    /// <summary>A chart command that adds a value to a list (as adding a drawing adds it to the chart's drawings).</summary>
    private sealed class AddValueCommand(List<int> values, int value) : IChartCommand, IUndoRedo
    {
        public bool Visible => true;
        public bool Enabled => true;
        public string VisualName => "Add";
        public void Execute() => values.Add(value);
        public bool CanUndo() => values.Contains(value);
        public void Undo() => values.Remove(value);
        public bool CanRedo() => !values.Contains(value);
        public void Redo() => values.Add(value);
        public void Dispose() { }
    }

    [Fact]
    public void Commands_are_undone_and_redone_and_a_new_command_drops_the_redo_branch()
    {
        var values = new List<int>();
        // The processor is internal to the library (each chart creates its own); it is used through its interface.
        var type = typeof(IChartCommandProcessor).Assembly.GetType("TradingPlatform.PresentationLayer.Renderers.Chart.Commands.ChartCommandProcessor");
        var processor = (IChartCommandProcessor)Activator.CreateInstance(type, nonPublic: true);
        processor.IsUndoRedoAllowed = true;

        processor.ExecuteCommand(new AddValueCommand(values, 1));
        processor.ExecuteCommand(new AddValueCommand(values, 2));
        Assert.Equal([1, 2], values);

        processor.Undo();
        processor.Undo();
        Assert.Empty(values);
        Assert.False(processor.CanUndo());

        processor.Redo();
        Assert.Equal([1], values);

        processor.ExecuteCommand(new AddValueCommand(values, 3));
        Assert.False(processor.CanRedo());
        processor.Undo();
        Assert.Equal([1], values);
    }

    [Fact]
    public void Ohlc_depth_builder_makes_four_book_snapshots_a_tick_apart_with_a_quarter_of_the_volume_each()
    {
        // The replay's quote builders are internal to the library; OhlcDomQuotesBuilder(symbol, fixedVolume, volume, offsetInTicks).
        var symbol = new MessageSymbol("S1") { VariableTickList = [new VariableTick(0.5)], MinLot = 1, MaxLot = 100, LotStep = 1 };
        var type = typeof(IChartCommandProcessor).Assembly.GetType("QuotesBuilders.OhlcDomQuotesBuilder");
        var builder = Activator.CreateInstance(type, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public,
            null, [symbol, false, 0.0, 1], null);
        var bar = new HistoryItemBar { TicksLeft = new DateTime(2026, 1, 5, 10, 0, 0, DateTimeKind.Utc).Ticks, Open = 100, High = 102, Low = 99, Close = 101, Volume = 10 };

        var quotes = ((IEnumerable<QuotesHolder>)type.GetMethod("Build").Invoke(builder, [new IHistoryItem[] { bar }])).ToList();

        Assert.Equal([100, 102, 99, 101], quotes.Select(q => q.Dom.Asks[0].Price));
        Assert.Equal([99.5, 101.5, 98.5, 100.5], quotes.Select(q => q.Dom.Bids[0].Price));
        Assert.All(quotes, q => Assert.Equal(2, q.Dom.Bids[0].Size)); // a quarter of 10 is 2.5, rounded down to the lot step
        Assert.Equal(8, quotes.SelectMany(q => q.Dom.Bids.Concat(q.Dom.Asks)).Select(l => l.Id).Distinct().Count());
    }

    private static object Builder(string type, params object[] args) => Activator.CreateInstance(typeof(IChartCommandProcessor).Assembly.GetType(type, true),
        System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public, null, args, null);

    private static List<QuotesHolder> Build(object builder, string method, HistoryItemBar bar) =>
        ((IEnumerable<QuotesHolder>)builder.GetType().GetMethod(method).Invoke(builder, [new IHistoryItem[] { bar }])).ToList();

    // The every-price builders walk the bar from Low to High in steps of the ticks per interval (2 ticks of 0.25 here),
    // so the walk ends at High: the book's asks, the marks and the trades alike.
    [Fact]
    public void Every_price_builders_walk_the_whole_bar_in_interval_steps()
    {
        var symbol = new MessageSymbol("S2") { VariableTickList = [new VariableTick(0.25)], MinLot = 1, MaxLot = 100, LotStep = 1 };
        var bar = new HistoryItemBar { TicksLeft = new DateTime(2026, 1, 5, 10, 0, 0, DateTimeKind.Utc).Ticks, Open = 100, High = 101, Low = 100, Close = 101, Volume = 50 };

        var dom = Build(Builder("QuotesBuilders.EveryPriceDomQuotesBuilder", symbol, false, 0.0, 1, EveryPriceInsideBarDirection.Up, 2), "Build", bar);
        var marks = Build(Builder("QuotesBuilders.EveryPriceMarkQuotesBuilder", symbol, EveryPriceInsideBarDirection.Up, 2), "Build", bar);
        var trades = Build(Builder("SimulationEnvironmentControls.Models.History.EveryPriceBarQuotesConverter", symbol, EveryPriceInsideBarDirection.Up, 2), "GetQuotes", bar);

        Assert.Equal([100, 100.5, 101], dom.Skip(1).Take(3).Select(q => q.Dom.Asks[0].Price));
        Assert.Equal([100, 100.5, 101], marks.Skip(1).Take(3).Select(q => q.Mark.Price));
        Assert.Equal([100, 100.5, 101], trades.Skip(1).Take(3).Select(q => q.Last.Price));
    }

    // A bar of 3 ticks of 0.1 counts 3 steps although 0.3 / 0.1 is just under 3 in floating point: the walk reaches High.
    [Fact]
    public void Every_price_builders_reach_the_high_with_a_decimal_tick()
    {
        var symbol = new MessageSymbol("S4") { VariableTickList = [new VariableTick(0.1)], MinLot = 1, MaxLot = 100, LotStep = 1 };
        var bar = new HistoryItemBar { TicksLeft = new DateTime(2026, 1, 5, 10, 0, 0, DateTimeKind.Utc).Ticks, Open = 100, High = 100.3, Low = 100, Close = 100.3, Volume = 60 };

        var dom = Build(Builder("QuotesBuilders.EveryPriceDomQuotesBuilder", symbol, false, 0.0, 1, EveryPriceInsideBarDirection.Up, 1), "Build", bar);
        var trades = Build(Builder("SimulationEnvironmentControls.Models.History.EveryPriceBarQuotesConverter", symbol, EveryPriceInsideBarDirection.Up, 1), "GetQuotes", bar);

        Assert.Equal([100, 100.1, 100.2, 100.3], dom.Skip(1).SkipLast(1).Select(q => Math.Round(q.Dom.Asks[0].Price, 6)));
        Assert.Equal([100, 100.1, 100.2, 100.3], trades.Skip(1).SkipLast(1).Select(q => Math.Round(q.Last.Price, 6)));
    }

    // The bid/ask bars' book snapshot is timed at the bid bar, so the replay plays it in its place.
    [Fact]
    public void Bid_ask_bars_book_snapshot_is_timed_at_the_bar()
    {
        var symbol = new MessageSymbol("S3") { VariableTickList = [new VariableTick(0.5)], MinLot = 1, MaxLot = 100, LotStep = 1 };
        var time = new DateTime(2026, 1, 5, 10, 0, 0, DateTimeKind.Utc);
        var bid = new HistoryItemBar { TicksLeft = time.Ticks, Open = 100, High = 100, Low = 100, Close = 100, Volume = 5 };
        var ask = new HistoryItemBar { TicksLeft = time.Ticks, Open = 100.5, High = 100.5, Low = 100.5, Close = 100.5, Volume = 5 };
        var builder = Builder("QuotesBuilders.BidAskBarsDomQuotesBuilder", symbol, false, 0.0);

        var quote = Assert.Single((IEnumerable<QuotesHolder>)builder.GetType().GetMethod("Build").Invoke(builder, [new IHistoryItem[] { bid, ask }]));

        Assert.Equal(time, quote.QuoteTime);
    }

    [Theory]
    [InlineData("EveryPriceQuoteMaker")]
    [InlineData("EveryPriceAlternateQuoteMaker")]
    public void Every_price_quote_makers_walk_the_whole_bar_in_steps_of_the_divider(string maker)
    {
        // The history emulator's quote makers are internal; (symbol, needQuoteEveryTick, volumeMultiplier, plus, minus, direction, divider).
        var symbol = new MessageSymbol("S1") { VariableTickList = [new VariableTick(0.5)], MinLot = 1, MaxLot = 100, LotStep = 1 };
        var type = typeof(IChartCommandProcessor).Assembly.GetType("TradingPlatform.PresentationLayer.Plugins.HistoryEmulator.EveryPriceInsideBar." + maker);
        var bar = new HistoryItemBar { TicksLeft = new DateTime(2026, 1, 5, 10, 0, 0, DateTimeKind.Utc).Ticks, Open = 100, High = 102, Low = 100, Close = 101, Volume = 50 };
        List<double> Walk(EveryPriceInsideBarDirection direction)
        {
            var quoteMaker = Activator.CreateInstance(type, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public,
                null, [symbol, false, 1.0, 0, 0, direction, 2], null);
            var quotes = ((IEnumerable<QuotesHolder>)type.GetMethod("MakeQuotes").Invoke(quoteMaker, [new IHistoryItem[] { bar }])).ToList();
            return quotes.Skip(1).SkipLast(1).Select(q => q.Dom.Asks[0].Price).ToList(); // between the open and the close quotes
        }

        // a range of 4 ticks with a divider of 2: 3 steps, 2 ticks apart, from one extreme to the other
        Assert.Equal([102, 101, 100], Walk(EveryPriceInsideBarDirection.UpDownUp));
        Assert.Equal([100, 101, 102], Walk(EveryPriceInsideBarDirection.DownUpDown));
    }
}

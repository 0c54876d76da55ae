using System.IO;
using T4;
using T4.Messages;
using T4ChartDecoder;
using Xunit;

namespace T4ChartDecoder.Tests;

/// <summary>009: framed T4 chart-data messages decoded into records; a malformed frame rejected.</summary>
public class T4BinaryDecoderTests
{
    private static readonly DateTime TradeDate = new(2026, 6, 1);
    private const string MarketId = "XCME_Eq ES (M26)";

    // The frame 009 reads: Int16 message type, Int16 (passed as the message version), Int32 length, payload.
    private static MemoryStream Frame(Message msg)
    {
        var payload = msg.Bytes;
        var ms = new MemoryStream();
        var w = new BinaryWriter(ms);
        w.Write((short)msg.MessageType);
        w.Write(msg.MessageVersion);
        w.Write(payload.Length);
        w.Write(payload);
        ms.Position = 0;
        return ms;
    }

    [Fact]
    public async Task DecodesAggregatedAndBatchMessages_AndRejectsMalformedFrame()
    {
        // Aggregated bars, written by 045's aggregated writer.
        var market = new Price.Market(MarketId, "", new Price(0.25m), 2, 12.5, "", null);
        var barStream = new MemoryStream();
        var aggWriter = new ChartDataWriterAggr(market, barStream);
        var t0 = TradeDate.AddHours(9);
        aggWriter.SaveBar(new ChartFormatAggr.Bar(TradeDate, t0, t0.AddSeconds(59), MarketId,
            new Price(4512m), new Price(4513.5m), new Price(4511.75m), new Price(4513m), 120, 50, 70, 30, 12, 18));
        aggWriter.SaveOpenInterest(MarketId, TradeDate, t0.AddHours(8), 2500);
        var aggregated = new MsgChartAggregatedData { Data = barStream.ToArray(), ActiveMarket = MarketId };

        var decoder = new T4BinaryDecoder();
        var bars = await decoder.DecodeAll(Frame(aggregated));
        var bar = Assert.Single(bars.Bars);
        Assert.Equal(MarketId, bar.MarketId);
        Assert.Equal(t0, bar.Time);
        Assert.Equal(new Price(4513.5m), bar.High);
        Assert.Equal(120, bar.Volume);
        Assert.Equal(2500, Assert.Single(bars.OpenInterests).OpenInterestValue);

        // A batch holding binary tick data, written by 045's binary writer.
        var tickStream = new MemoryStream();
        var tickWriter = ChartDataWriter.CreateChartDataWriter(tickStream, TradeDate, MarketId, ChartDataFormat.T4Bin, ChartDataType.Tick, ChartFormat.Options.None);
        tickWriter.SaveTrade(MarketId, t0.Ticks, 3, new Price(4512.25m), 3, new Price(0.25m), 2, "", 12.5m, "", null, false, BidOffer.Offer, null);
        tickWriter.SaveTrade(MarketId, t0.AddSeconds(2).Ticks, 1, new Price(4512m), 4, new Price(0.25m), 2, "", 12.5m, "", null, false, BidOffer.Bid, null);
        var batch = new MsgChartDataBatch { MarketID = MarketId, TradeDateStart = TradeDate, TradeDateEnd = TradeDate, DataType = ChartDataType.Tick };
        batch.BatchData.Add(new MsgChartDataBatch.MarketData { MarketID = MarketId, TradeDate = TradeDate, DataFormat = ChartDataFormat.Multi2BinaryStream, BinData = tickStream.ToArray(), Data = "" });

        var trades = (await decoder.DecodeAll(Frame(batch))).Trades;
        Assert.Equal(2, trades.Count);
        Assert.Equal(new Price(4512.25m), trades[0].Price);
        Assert.Equal(3, trades[0].Volume);
        Assert.Equal(t0.AddSeconds(2), trades[1].Time);
        Assert.Equal(BidOffer.Bid, trades[1].Side);

        // A frame whose header promises more payload than it carries is rejected.
        var truncated = Frame(aggregated).ToArray();
        var ex = await Assert.ThrowsAsync<DecodingException>(() => decoder.DecodeAll(new MemoryStream(truncated, 0, truncated.Length - 5)));
        Assert.Equal(ErrorType.InvalidFormat, ex.ErrorType);
    }
}

// The market data subscription request of the web API (namespace MarketData2), absent from the repository.
// Written from the vendor's use (QUAREVIAVendor.Subscriptions.cs); field numbers are this program's own.
using ProtoBuf;

namespace MarketData2
{
    /// <summary>Sets the level of real-time data for one contract; LevelNone ends the subscription.</summary>
    [ProtoContract]
    public class MarketDataSubscription
    {
        public enum Level
        {
            LevelNone = 0,
            LevelTrades = 1,
            LevelTradesBba = 2,
            LevelTradesBbaVolumes = 3,
            LevelBook = 4,
            LevelMbocWithTacv = 5,
        }

        [ProtoMember(1)] public uint ContractId { get; set; }
        [ProtoMember(2)] public uint RequestId { get; set; }
        [ProtoMember(3)] public uint level { get; set; }
        [ProtoMember(4)] public bool IncludePastMarketValues { get; set; }
        [ProtoMember(5)] public bool IncludeTradeAttributes { get; set; }
    }
}

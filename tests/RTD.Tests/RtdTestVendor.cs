using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace RTD.Tests;

/// <summary>The tests' market-data vendor: symbols and quotes, last trades, books and accounts the tests push, minute bars, symbol search.</summary>
public class RtdTestVendor : Vendor
{
    public const string VENDOR_NAME = "RTD test vendor";

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    private readonly List<MessageSymbol> symbols = new();

    public override IList<MessageSymbol> GetSymbols(CancellationToken token)
    {
        lock (this.symbols)
            return this.symbols.ToList();
    }

    public void AddSymbol(string id) => this.AddSymbol(new MessageSymbol(id) { Name = id, TickSize = 0.01, LotStep = 1, MinLot = 1, HistoryType = HistoryType.BidAsk });

    public void AddSymbol(MessageSymbol symbol)
    {
        lock (this.symbols)
            this.symbols.Add(symbol);
        this.PushMessage(symbol);
    }

    public void Push(Message message) => this.PushMessage(message);

    public readonly List<IHistoryItem> Bars = new();

    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters) => this.Bars.ToList();

    public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
    {
        lock (this.symbols)
            return this.symbols.Where(s => s.Id.Contains(requestParameters.FilterName)).ToList<MessageSymbolInfo>();
    }
}

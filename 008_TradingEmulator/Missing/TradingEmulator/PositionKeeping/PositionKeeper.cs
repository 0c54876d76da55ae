// Base of the per-symbol, per-account position keepers (NettingPositionKeeper for one netted position, HedgedPositionTradingEmulator for a
// buy and a sell leg). Not in the repository; written from its callers: the vendor base creates one per symbol and
// account, the order matching engine feeds it fills and books, clearing charges swaps and delivers positions.
#nullable enable
using EmulatorBasedHelper;
using TradingEmulator.EmulatorApi;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingEmulator.PositionKeeping;

internal abstract class PositionKeeper
{
    /// <summary>The symbol the positions are in.</summary>
    protected readonly MessageSymbol messageSymbol;

    /// <summary>The symbol's fee calculator; null when the symbol has no fee settings.</summary>
    protected readonly IFeeCalculator? feeCalculator;

    /// <summary>The account the positions belong to.</summary>
    protected readonly string accountId;

    private event Action<Message>? MessageRaised;
    private event Action<string, PnL, PnL>? PnLChanged;

    protected PositionKeeper(MessageSymbol symbol, IFeeCalculator? feeCalculator, string accountId)
    {
        this.messageSymbol = symbol;
        this.feeCalculator = feeCalculator;
        this.accountId = accountId;
    }

    public abstract IEnumerable<MessageOpenPosition> AllPositions { get; }

    /// <summary>The quantity an order on this side could close.</summary>
    internal abstract double 낿(MessageOpenOrder order);

    /// <summary>Applies a fill (closing or opening) to the positions and sets its fee and P/L.</summary>
    internal abstract void 낿(MessageTrade trade, string positionId, bool isClosing);

    /// <summary>Revalues the open positions on a new book.</summary>
    internal abstract void 낿(DomWrapper dom);

    /// <summary>The unrealized P/L of a position.</summary>
    public abstract PnL? 낿(string positionId);

    /// <summary>The open position of that id.</summary>
    public abstract MessageOpenPosition? GetPosition(string positionId);

    /// <summary>Adds a swap to a position's unrealized P/L.</summary>
    internal abstract void 낿(string positionId, double swap);

    /// <summary>The position id an order's fill goes to.</summary>
    internal abstract string? GetFillPositionId(string orderId);

    /// <summary>Closes every position (stop-out, delivery).</summary>
    internal abstract void 낿();

    /// <summary>Subscribes to the position messages.</summary>
    public void 낿(Action<Message> handler) => this.MessageRaised += handler;

    /// <summary>Subscribes to changes of the unrealized P/L (account id, before, after).</summary>
    public void 낿(Action<string, PnL, PnL> handler) => this.PnLChanged += handler;

    /// <summary>
    /// Delivers every open position as a delivered asset at that time and closes the positions.
    /// </summary>
    internal IEnumerable<Message> 낿(DateTime creationTime)
    {
        var delivered = this.AllPositions.Select(p => new MessageOpenDeliveredAsset
        {
            Id = Guid.NewGuid().ToString(),
            AccountId = p.AccountId,
            SymbolId = p.SymbolId,
            Quantity = p.Quantity,
            CreationTime = creationTime,
        }).ToArray();

        if (delivered.Length > 0)
            this.낿();

        return delivered;
    }

    protected void 낿(Message message) => this.MessageRaised?.Invoke(message);

    protected void 낿(string accountId, PnL? previous, PnL? current) => this.PnLChanged?.Invoke(accountId, previous!, current!);

    /// <summary>
    /// The unrealized P/L of a position at the book's best price on the closing side (bid for a long, ask for a short),
    /// with the fee of closing it there and the swaps carried so far.
    /// </summary>
    protected PnL 낿(MessageOpenPosition position, DomWrapper dom, double swaps)
    {
        double closePrice = position.Side switch
        {
            Side.Buy => dom.Bids?.FirstOrDefault()?.Price ?? double.NaN,
            Side.Sell => dom.Asks?.FirstOrDefault()?.Price ?? double.NaN,
            _ => double.NaN,
        };

        double fee = this.feeCalculator?.CalculateFee(position.Quantity, PositionImpactType.Close, closePrice) ?? 0.0;
        double gross = CalculateGrossPnL(new PnLRequestParameters
        {
            OpenPrice = position.OpenPrice,
            ClosePrice = closePrice,
            Quantity = position.Quantity,
            Side = position.Side,
        }, this.messageSymbol);

        string assetId = this.messageSymbol.QuotingCurrencyAssetID;
        return new PnL
        {
            GrossPnL = new PnLItem { Value = gross, AssetID = assetId },
            NetPnL = new PnLItem { Value = gross + fee, AssetID = assetId },
            Fee = new PnLItem { Value = fee, AssetID = assetId },
            Swaps = new PnLItem { Value = swaps, AssetID = assetId },
        };
    }

    /// <summary>
    /// Creates the keeper for the symbol's netting: a buy and a sell leg where the symbol holds several positions, one
    /// netted position otherwise.
    /// </summary>
    internal static PositionKeeper Create(MessageSymbol symbol, IFeeCalculator? feeCalculator, string accountId)
    {
        if (symbol.NettingType == NettingType.MultiPosition)
            return new TradingEmulator.HedgedPositionTradingEmulator(symbol, feeCalculator!, accountId);

        return new NettingPositionKeeper(symbol, feeCalculator!, accountId);
    }

    /// <summary>
    /// Gross P/L of closing a quantity opened at OpenPrice at ClosePrice: (close - open) for a buy, (open - close) for a
    /// sell, times the quantity in units (lots times lot size, or ticks times tick cost per tick size). NaN close
    /// price gives NaN.
    /// </summary>
    internal static double CalculateGrossPnL(PnLRequestParameters parameters, MessageSymbol symbol)
    {
        if (double.IsNaN(parameters.ClosePrice))
            return double.NaN;

        double quantity = parameters.Quantity;
        if (symbol.QuotingType == SymbolQuotingType.LotSize)
        {
            quantity *= symbol.LotSize;
        }
        else if (symbol.QuotingType == SymbolQuotingType.Ticks)
        {
            var tick = symbol.VariableTickList?.FirstOrDefault();
            if (tick != null)
                quantity *= tick.TickCost / tick.TickSize;
        }

        double move = parameters.Side == Side.Buy
            ? parameters.ClosePrice - parameters.OpenPrice
            : parameters.OpenPrice - parameters.ClosePrice;

        return quantity * move;
    }
}

/*
 * Keeps one netted position per symbol. Fills on the held side, or fills when flat, are queued as
 * open lots. Fills on the opposite side consume lots from the front in first-in, first-out order,
 * record realized gross and net PnL on the trade, and may reverse the position with any quantity
 * left over. After each fill the position is rebuilt from the remaining lots with a size-weighted
 * open price, or closed when no size is left. Order book updates recompute unrealized PnL and
 * carry accumulated swaps forward, swap charges are added onto that unrealized value, and the
 * parameterless 낿 clears everything.
 */
namespace TradingEmulator.PositionKeeping;

using EmulatorBasedHelper;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingEmulator.EmulatorApi;

/// <inheritdoc />
internal sealed class NettingPositionKeeper : PositionKeeper
{
    /// <summary>
    /// Holds the current position, the list of open lots it is built from, and its unrealized PnL;
    /// the position and the PnL are null whenever the keeper is flat.
    /// </summary>
    private readonly TradingEmulator.HedgeLeg state;
    /// <summary>
    /// Generated once per keeper and given to every position it builds, so a position reopened
    /// after a full close keeps the same id; the 낿(string) lookup matches against it.
    /// </summary>
    private readonly string positionId;

    /// <inheritdoc />
    public override IEnumerable<MessageOpenPosition> AllPositions
    {
        get
        {
            // At most one position exists because all fills are netted into it.
            if (this.state.Position != null)
                return new[] { this.state.Position };

            return Array.Empty<MessageOpenPosition>();
        }
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="NettingPositionKeeper"/> class.
    /// </summary>
    /// <param name="symbol">Symbol.</param>
    /// <param name="logger">Logger.</param>
    /// <param name="id">Id.</param>
    public NettingPositionKeeper(MessageSymbol symbol, IFeeCalculator logger, string id)
        : base(symbol, logger, id)
    {
        this.positionId = Guid.NewGuid().ToString();
        this.state = new TradingEmulator.HedgeLeg
        {
            OpenTrades = [],
        };
    }

    /// <inheritdoc />
    internal override double 낿(MessageOpenOrder _) =>
        this.state.Position?.Quantity ?? 0;

    /// <inheritdoc />
    internal override void 낿(MessageTrade trade, string _, bool __)
    {
        Side side;
        // A fill opens or adds to the position when flat or on the same side as the held position;
        // otherwise it reduces, closes or reverses the position.
        if (this.state.Position == null || this.state.Position.Side == trade.Side)
        {
            this.state.OpenTrades.Add(new PriceLevelItem
            {
                Price = trade.Price,
                Size = trade.Quantity,
            });
            trade.PositionImpactType = PositionImpactType.OpenPosition;
            side = trade.Side;
            // With no fee calculator the fee is 0.
            var fee = this.feeCalculator?.CalculateFee(trade.Quantity, trade.PositionImpactType, trade.Price) ?? 0;
            trade.Fee = new PnLItem
            {
                Value = fee,
                AssetID = this.messageSymbol.QuotingCurrencyAssetID,
            };
            trade.NetPnl = new PnLItem
            {
                Value = fee,
                AssetID = this.messageSymbol.QuotingCurrencyAssetID,
            };
        }
        else
        {
            // Sizes are compared and subtracted as decimal so that lot matching can reach exactly
            // zero, e.g. 0.3 minus 0.1 minus 0.2 is 0 in decimal but not in double.
            var quantity = (decimal)trade.Quantity;
            var tradesToClose = new List<PriceLevelItem>();

            // Lots are consumed oldest first. Example: lots 2@100 and 3@110 and a sell of 4 close
            // all of 2@100, then split the second lot into 1@110 kept at the front and 2@110
            // closed, leaving quantity 0.
            while (this.state.OpenTrades.Any()
                && quantity > 0)
            {
                var openTrade = this.state.OpenTrades.First();
                if ((decimal)openTrade.Size == quantity)
                {
                    this.state.OpenTrades.Remove(openTrade);
                    tradesToClose.Add(openTrade);
                    quantity = 0;
                }
                else if ((decimal)openTrade.Size > quantity)
                {
                    // The partially used lot is replaced at index 0 so it stays the oldest and is
                    // consumed first next time.
                    this.state.OpenTrades.Remove(openTrade);
                    this.state.OpenTrades.Insert(index: 0, new PriceLevelItem
                    {
                        Price = openTrade.Price,
                        Size = (double)((decimal)openTrade.Size - quantity),
                    });
                    tradesToClose.Add(new PriceLevelItem
                    {
                        Price = openTrade.Price,
                        Size = (double)quantity,
                    });
                    quantity = 0;
                }
                else
                {
                    this.state.OpenTrades.Remove(openTrade);
                    tradesToClose.Add(openTrade);
                    quantity -= (decimal)openTrade.Size;
                }
            }

            trade.PositionImpactType = PositionImpactType.ClosePosition;

            // The realized open price is the size-weighted average of the closed pieces; in the
            // example above it is (2*100 + 2*110) / 4 = 105.
            var closeQuantity = tradesToClose.Sum(item => (decimal)item.Size);
            var openPrice = (double)(tradesToClose.Sum(item => (decimal)item.Price * (decimal)item.Size) / closeQuantity);
            // Gross PnL is computed for the side being closed, which is the opposite of the
            // incoming trade's side.
            var price = PositionKeeper.CalculateGrossPnL(
                new PnLRequestParameters
                {
                    OpenPrice = openPrice,
                    ClosePrice = trade.Price,
                    Quantity = (double)closeQuantity,
                    Side = trade.Side == Side.Buy ? Side.Sell : Side.Buy,
                },
                this.messageSymbol);
            // The close fee is charged on the closed quantity only, not on any quantity left over
            // to reverse the position.
            var fee = this.feeCalculator?.CalculateFee((double)closeQuantity, trade.PositionImpactType, trade.Price) ?? 0;

            var assetId = this.messageSymbol.QuotingCurrencyAssetID;
            trade.GrossPnl = new PnLItem
            {
                Value = price,
                AssetID = assetId,
            };
            trade.NetPnl = new PnLItem
            {
                Value = price + fee,
                AssetID = assetId,
            };
            trade.Fee = new PnLItem
            {
                Value = fee,
                AssetID = assetId,
            };

            // Quantity left after all lots are consumed reverses the position. For example,
            // holding 2 long and selling 5 closes 2 and opens a 3 short lot at the trade price.
            if (quantity > 0)
            {
                this.state.OpenTrades.Add(new PriceLevelItem
                {
                    Price = trade.Price,
                    Size = (double)quantity,
                });

                // When no quantity is left over, the side is taken from the held position instead.
                side = trade.Side;
            }
            else
                side = this.state.Position.Side;
        }

        // The position is rebuilt from the remaining lots on every fill, so its open price stays
        // size-weighted. OpenTime and OpenOrderId are taken from the latest fill.
        var totalQuantity = this.state.OpenTrades.Sum(item => (decimal)item.Size);
        if (totalQuantity > 0)
        {
            this.state.Position = new MessageOpenPosition(this.messageSymbol.Id)
            {
                PositionId = this.positionId,
                AccountId = trade.AccountId,
                OpenPrice = (double)(this.state.OpenTrades.Sum(item => (decimal)item.Price * (decimal)item.Size) / totalQuantity),
                Quantity = (double)totalQuantity,
                Side = side,
                OpenTime = trade.DateTime,
                OpenOrderId = trade.OrderId,
            };

            base.낿(this.state.Position);
        }
        else
        {
            // No size is left, so the position is fully closed. The message uses the id of the
            // position being removed, which is why it is built before the position is cleared.
            var closePositionMessage = new MessageClosePosition
            {
                PositionId = this.state.Position.PositionId,
            };

            base.낿(closePositionMessage);

            this.state.Position = null;
            // This receives the last unrealized PnL together with null, and the stored value is
            // cleared after this call.
            base.낿(this.accountId, this.state.UnrealizedPl, null);
            this.state.UnrealizedPl = null;
        }
    }

    /// <inheritdoc />
    internal override void 낿(DomWrapper dom)
    {
        // Without a position there is no unrealized PnL to update.
        if (this.state.Position == null)
            return;

        // Snapshot of the previous unrealized value, copied so it survives replacement; it stays
        // null before the first computation.
        var prev = this.state.UnrealizedPl == null
            ? this.state.UnrealizedPl
            : new PnL
            {
                GrossPnL = new PnLItem
                {
                    Value = this.state.UnrealizedPl.GrossPnL.Value,
                    AssetID = this.messageSymbol.QuotingCurrencyAssetID,
                },
                NetPnL = new PnLItem
                {
                    Value = this.state.UnrealizedPl.NetPnL.Value,
                    AssetID = this.messageSymbol.QuotingCurrencyAssetID,
                },
                Fee = new PnLItem
                {
                    Value = this.state.UnrealizedPl.Fee.Value,
                    AssetID = this.messageSymbol.QuotingCurrencyAssetID,
                },
                Swaps = new PnLItem
                {
                    Value = this.state.UnrealizedPl.Swaps.Value,
                    AssetID = this.messageSymbol.QuotingCurrencyAssetID,
                },
            };
        // Accumulated swaps are passed in so the new unrealized value keeps them; 0 is used when
        // none exist yet.
        this.state.UnrealizedPl = this.낿(this.state.Position, dom, this.state.UnrealizedPl?.Swaps.Value ?? 0);

        // This receives both the snapshot taken before the update and the new value.
        this.낿(this.accountId, prev, this.state.UnrealizedPl);
    }

    /// <inheritdoc />
    public override PnL? 낿(string id) =>
        this.positionId == id
            ? this.state.UnrealizedPl
            : null;

    /// <inheritdoc />
    public override MessageOpenPosition? GetPosition(string _) =>
        this.state.Position;

    /// <inheritdoc />
    internal override void 낿(string _, double swap)
    {
        // Without an open position there is nothing to carry the swap. Before the first order book
        // update after opening, a zero unrealized value is started so the swap is kept.
        if (this.state.Position == null)
            return;

        this.state.UnrealizedPl ??= new PnL
        {
            GrossPnL = new PnLItem { Value = 0, AssetID = this.messageSymbol.QuotingCurrencyAssetID },
            NetPnL = new PnLItem { Value = 0, AssetID = this.messageSymbol.QuotingCurrencyAssetID },
            Fee = new PnLItem { Value = 0, AssetID = this.messageSymbol.QuotingCurrencyAssetID },
            Swaps = new PnLItem { Value = 0, AssetID = this.messageSymbol.QuotingCurrencyAssetID },
        };

        // A copy is required here because the swap is added to the stored object in place, which
        // would otherwise change the snapshot as well.
        var prev = new PnL
        {
            GrossPnL = new PnLItem
            {
                Value = this.state.UnrealizedPl!.GrossPnL.Value,
                AssetID = this.messageSymbol.QuotingCurrencyAssetID,
            },
            NetPnL = new PnLItem
            {
                Value = this.state.UnrealizedPl!.NetPnL.Value,
                AssetID = this.messageSymbol.QuotingCurrencyAssetID,
            },
            Fee = new PnLItem
            {
                Value = this.state.UnrealizedPl!.Fee.Value,
                AssetID = this.messageSymbol.QuotingCurrencyAssetID,
            },
            Swaps = new PnLItem
            {
                Value = this.state.UnrealizedPl.Swaps.Value,
                AssetID = this.messageSymbol.QuotingCurrencyAssetID,
            },
        };

        // This call mutates the stored unrealized PnL directly rather than replacing it.
        this.state.UnrealizedPl.Swaps.Value += swap;

        this.낿(this.accountId, prev, this.state.UnrealizedPl);
    }

    /// <inheritdoc />
    internal override string? GetFillPositionId(string _) =>
        null;

    /// <inheritdoc />
    internal override void 낿()
    {
        // A close message is sent only when a position is held; the state is reset either way.
        if (this.state.Position != null)
        {
            var closePositionMessage = new MessageClosePosition
            {
                PositionId = this.state.Position.PositionId,
            };

            base.낿(closePositionMessage);
        }

        // The open lots are cleared together with the position, so the next fill starts from flat.
        this.state.Position = null;
        this.state.UnrealizedPl = null;
        this.state.OpenTrades.Clear();
    }
}

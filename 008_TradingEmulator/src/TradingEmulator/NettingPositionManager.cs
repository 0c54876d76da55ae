/*
 * Maintains netting positions for one symbol, keyed by the id of the order that opened each, and
 * turns every incoming trade into position updates and realized PnL. ProcessTrade grows a position
 * on the same side, offsets open lots first-in-first-out when the side is opposite, or opens a new
 * position. Each change is announced through SendMessage as an open-position or close-position
 * message. Quantity and the size-weighted open price are recomputed from each position's
 * OpenTrades lots after every change. UpdateUnrealizedPnL recomputes floating profit from the
 * order book and publishes it with the previous total. AddSwap accumulates swaps, which
 * UpdateUnrealizedPnL carries forward.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using EmulatorBasedHelper;

namespace TradingEmulator
{

    internal sealed class NettingPositionManager : PositionManager
    {
        /// <summary>
        /// Holds the total floating PnL published on the previous call. UpdateUnrealizedPnL passes
        /// it as the previous value and nulls it once everything is flat, so the empty state is
        /// reported only once.
        /// </summary>
        private PnL _pl;

        /// <summary>
        /// Holds open positions keyed by opening order id, which is also each position's
        /// PositionId, so removals by PositionId hit the same key. ProcessTrade keeps all entries
        /// on one side: an opposite trade from a new order consumes every lot before any remainder
        /// opens on its side.
        /// </summary>
        private readonly Dictionary<string, PositionState> _positions;

        /// <summary>
        /// The values are copied into an array, so CloseAllPositions can clear the dictionary
        /// without enumerating it live.
        /// </summary>
        public override IEnumerable<MessageOpenPosition> AllPositions => _positions.Values.Select(l => l.Position).ToArray();


        /// <summary>
        /// Конструктор немтинга
        /// </summary>
        public NettingPositionManager(MessageSymbol symbol, MessageSender sender, string aggregationType) : base(symbol, sender, aggregationType)
        {
            _positions = new Dictionary<string, PositionState>();
        }

        public override MessageOpenPosition GetPosition(string positionId) => _positions.TryGetValue(positionId, out var state) ? state.Position : null;

        public override PnL GetUnrealizedPnL(string positionId) => _positions.TryGetValue(positionId, out var state) ? state.UnrealizedPl : null;

        /// <summary>
        /// Relies on all positions sharing one side. An order on that same side closes nothing and
        /// gets 0, an opposite order may close the whole net quantity, and with no positions the
        /// result is 0. Example: positions of 2 and 3 long and a sell order give 5.
        /// </summary>
        internal override double GetClosingQuantity(MessageOpenOrder order)
        {
            return _positions.Any()
                ? _positions.First().Value.Position.Side == order.Side
                    ? 0
                    : _positions.Values.Sum(l2 => l2.Position.Quantity)
                : 0;
        }

        internal override void ProcessTrade(MessageTrade trade, string source, bool silent)
        {
            // Trades without an order id cannot be keyed to a position, so they are ignored and
            // their PositionImpactType, fee and PnL fields stay as received.
            if (string.IsNullOrEmpty(trade.OrderId))
            {
                return;
            }

            // A further fill of the order that opened a position lands here, and it adjusts only
            // that one position.
            if (_positions.TryGetValue(trade.OrderId, out var pos)) //попал во время сделки своего ордера
            {
                if (trade.Side == pos.Position.Side)//увеличиваем позицию
                {

                    // Each fill is stored as its own lot, so later closes can consume lots in
                    // arrival order. Example: lots (100, 2) and (110, 3) give quantity 5 and open
                    // price (200 + 330) / 5 = 106. Summing in decimal avoids double rounding in
                    // the average.
                    pos.OpenTrades.Add(new PriceLevelItem { Price = trade.Price, Size = trade.Quantity });

                    var allSize = pos.OpenTrades.Sum(l => (decimal)l.Size);
                    pos.Position.Quantity = (double)allSize;
                    pos.Position.OpenPrice = (double)(pos.OpenTrades.Sum(l => (decimal)l.Price * (decimal)l.Size) / allSize);
                    SendMessage(new MessageOpenPosition(pos.Position.SymbolId)
                    {
                        AccountId = trade.AccountId,
                        OpenPrice = pos.Position.OpenPrice,
                        PositionId = pos.Position.PositionId,
                        Quantity = pos.Position.Quantity,
                        Side = pos.Position.Side,
                        OpenTime = pos.Position.OpenTime,
                        OpenOrderId = pos.Position.OpenOrderId
                    });

                    trade.PositionImpactType = PositionImpactType.Open;

                    // An increase is charged as an opening fee on the fill's full quantity, and
                    // NetPnl carries only that fee because nothing is realized.
                    var fee = FeeModel?.CalculateFees(trade.Quantity, trade.PositionImpactType, trade.Price) ?? 0;

                    trade.Fee = new PnLItem() { Value = fee, AssetID = Symbol.QuotingCurrencyAssetID };
                    trade.NetPnl = new PnLItem() { Value = fee, AssetID = Symbol.QuotingCurrencyAssetID };

                }
                else //если сделка пошла в минус сокращаем позиции
                {
                    // Consumes lots from the front. An equal lot is removed whole, a larger lot is
                    // split with the remainder kept at the front at its own price, and a smaller
                    // lot is removed with the rest of q carried to the next lot. Quantity beyond
                    // what this position holds stays in q and opens nothing in this branch.
                    decimal q = (decimal)trade.Quantity;
                    var trades = new List<PriceLevelItem>();

                    while (pos.OpenTrades.Any() && q > 0)
                    {
                        var item = pos.OpenTrades.First();
                        if ((decimal)item.Size == q)
                        {
                            pos.OpenTrades.Remove(item);
                            trades.Add(item);
                            q = 0;
                            continue;
                        }

                        if ((decimal)item.Size > q)
                        {
                            pos.OpenTrades.Remove(item);
                            pos.OpenTrades.Insert(0, new PriceLevelItem { Price = item.Price, Size = (double)((decimal)item.Size - q) });
                            trades.Add(new PriceLevelItem { Price = item.Price, Size = (double)q });
                            q = 0;
                            continue;
                        }

                        pos.OpenTrades.Remove(item);
                        trades.Add(item);
                        q -= (decimal)item.Size;
                    }

                    trade.PositionImpactType = PositionImpactType.Close;

                    // Realized profit uses the size-weighted price of only the consumed lots.
                    // Example: lots (100, 2), (110, 3) and a sell of 4 consume (100, 2) and (110,
                    // 2), giving open price 105 on quantity 4, while the position keeps (110, 1).
                    var allQ = (decimal)trades.Sum(l => (decimal)l.Size);
                    var openPrice = (double)(trades.Sum(l => (decimal)l.Price * (decimal)l.Size) / allQ);
                    // The side passed is the closed position's side, which is the opposite of the
                    // trade's side.
                    var grossPnL = CalculateGrossPnL(new PnLRequestParameters()
                    {
                        OpenPrice = openPrice,
                        ClosePrice = trade.Price,
                        Quantity = (double)allQ,
                        Side = trade.Side == Side.Buy ? Side.Sell : Side.Buy
                    }, Symbol);

                    // The fee is computed on the quantity actually closed, not the trade quantity,
                    // and is added to gross. Net therefore equals gross only when the fee model
                    // yields 0 or is absent.
                    var fee = FeeModel?.CalculateFees((double)allQ, trade.PositionImpactType, trade.Price) ?? 0;

                    var assetId = Symbol.QuotingCurrencyAssetID;
                    trade.GrossPnl = new PnLItem { Value = grossPnL, AssetID = assetId };
                    trade.NetPnl = new PnLItem { Value = grossPnL + fee, AssetID = assetId };
                    trade.Fee = new PnLItem { Value = fee, AssetID = assetId };
                    // A partly reduced position is re-announced with its recomputed quantity and
                    // price. An emptied one is dropped from the dictionary and a close message is
                    // sent.
                    if (pos.OpenTrades.Any())
                    {
                        var allSize = (decimal)pos.OpenTrades.Sum(l => (decimal)l.Size);
                        pos.Position.OpenPrice = (double)(pos.OpenTrades.Sum(l => (decimal)l.Price * (decimal)l.Size) / allSize);
                        pos.Position.Quantity = (double)allSize;
                        SendMessage(new MessageOpenPosition(pos.Position.SymbolId)
                        {
                            AccountId = trade.AccountId,
                            OpenPrice = pos.Position.OpenPrice,
                            PositionId = pos.Position.PositionId,
                            Quantity = pos.Position.Quantity,
                            Side = pos.Position.Side,
                            OpenTime = pos.Position.OpenTime,
                            OpenOrderId = pos.Position.OpenOrderId
                        });
                    }
                    else
                    {
                        _positions.Remove(pos.Position.PositionId);
                        SendMessage(new MessageClosePosition { PositionId = pos.Position.PositionId });
                    }
                }
            }
            else
            {
                // A new order trading against the side currently held offsets positions in the
                // order the dictionary enumerates them, using the same lot consumption as above.
                // With no positions, or with positions on the same side, the trade falls through
                // to opening a new position.
                if (_positions.Any() && _positions.First().Value.Position.Side != trade.Side)
                {
                    decimal q = (decimal)trade.Quantity;
                    var trades = new List<PriceLevelItem>();
                    var poses = new List<PositionState>();

                    foreach (var pos2 in _positions.Values)
                    {
                        // Once q reaches 0 the foreach still visits the remaining positions. The
                        // while loop does nothing for them, and they are re-announced unchanged
                        // because they still hold lots.
                        while (pos2.OpenTrades.Any() && q > 0)
                        {
                            var item = pos2.OpenTrades.First();
                            if ((decimal)item.Size == q)
                            {
                                pos2.OpenTrades.Remove(item);
                                trades.Add(item);
                                q = 0;
                                continue;
                            }

                            if ((decimal)item.Size > q)
                            {
                                pos2.OpenTrades.Remove(item);
                                pos2.OpenTrades.Insert(0, new PriceLevelItem { Price = item.Price, Size = (double)((decimal)item.Size - q) });
                                trades.Add(new PriceLevelItem { Price = item.Price, Size = (double)q });
                                q = 0;
                                continue;
                            }

                            pos2.OpenTrades.Remove(item);
                            trades.Add(item);
                            q -= (decimal)item.Size;
                        }

                        if (pos2.OpenTrades.Any())
                        {
                            var allSize = (decimal)pos2.OpenTrades.Sum(pli => (decimal)pli.Size);
                            pos2.Position.OpenPrice = (double)(pos2.OpenTrades.Sum(pli => (decimal)pli.Price * (decimal)pli.Size) / allSize);
                            pos2.Position.Quantity = (double)allSize;
                            SendMessage(new MessageOpenPosition(pos2.Position.SymbolId)
                            {
                                AccountId = trade.AccountId,
                                OpenPrice = pos2.Position.OpenPrice,
                                PositionId = pos2.Position.PositionId,
                                Quantity = pos2.Position.Quantity,
                                Side = pos2.Position.Side,
                                OpenTime = pos2.Position.OpenTime,
                                OpenOrderId = pos2.Position.OpenOrderId
                            });
                        }
                        else
                        {
                            // Emptied positions are collected and removed after the foreach,
                            // because removing from a Dictionary while enumerating its Values
                            // throws InvalidOperationException.
                            poses.Add(pos2);
                            SendMessage(new MessageClosePosition { PositionId = pos2.Position.PositionId });
                        }
                    }

                    foreach (var closed in poses)
                    {
                        _positions.Remove(closed.Position.PositionId);
                    }

                    trade.PositionImpactType = PositionImpactType.Close;

                    // Realized PnL and fee cover only the quantity that offset existing lots,
                    // which may have come from several positions.
                    var allQ = (decimal)trades.Sum(l => (decimal)l.Size);
                    var openPrice = (double)(trades.Sum(l => (decimal)l.Price * (decimal)l.Size) / allQ);
                    var grossPnL = CalculateGrossPnL(new PnLRequestParameters()
                    {
                        OpenPrice = openPrice,
                        ClosePrice = trade.Price,
                        Quantity = (double)allQ,
                        Side = trade.Side == Side.Buy ? Side.Sell : Side.Buy
                    }, Symbol);

                    var fee = FeeModel?.CalculateFees((double)allQ, trade.PositionImpactType, trade.Price) ?? 0;

                    var assetId = Symbol.QuotingCurrencyAssetID;
                    trade.PositionImpactType = PositionImpactType.Close;
                    trade.GrossPnl = new PnLItem { Value = grossPnL, AssetID = assetId };
                    trade.NetPnl = new PnLItem { Value = grossPnL + fee, AssetID = assetId };
                    trade.Fee = new PnLItem { Value = fee, AssetID = assetId };
                    // Quantity left after the loop means every lot was consumed and all old
                    // positions are gone. The remainder opens a new position on the trade's side,
                    // keyed by this order id, at the trade price. Example: long 3 and a sell of 5
                    // closes 3 and opens a 2 short.
                    if (q > 0)
                    {
                        pos = new PositionState
                        {
                            Position = new MessageOpenPosition(trade.SymbolId)
                            {
                                AccountId = trade.AccountId,
                                OpenPrice = trade.Price,
                                PositionId = trade.OrderId,
                                Quantity = (double)q,
                                Side = trade.Side,
                                OpenTime = trade.DateTime,
                                OpenOrderId = trade.OrderId
                            },
                            OpenTrades = new List<PriceLevelItem>
                            {
                                new PriceLevelItem{ Price = trade.Price, Size = (double)q}
                            }
                        };
                        _positions[trade.OrderId] = pos;
                        SendMessage(new MessageOpenPosition(pos.Position.SymbolId)
                        {
                            AccountId = trade.AccountId,
                            OpenPrice = pos.Position.OpenPrice,
                            PositionId = pos.Position.PositionId,
                            Quantity = pos.Position.Quantity,
                            Side = pos.Position.Side,
                            OpenTime = pos.Position.OpenTime,
                            OpenOrderId = pos.Position.OpenOrderId
                        });
                    }
                    // The trade stays marked Close even when a remainder opened, and no opening
                    // fee is charged for that remainder.
                    return;
                }

                // Handles the first fill of a new order when there are no positions or the
                // positions are on the same side. The fill becomes its own position with a single
                // lot.
                var pos1 = new PositionState
                {
                    Position = new MessageOpenPosition(trade.SymbolId)
                    {
                        AccountId = trade.AccountId,
                        OpenPrice = trade.Price,
                        PositionId = trade.OrderId,
                        Quantity = trade.Quantity,
                        Side = trade.Side,
                        OpenTime = trade.DateTime,
                        OpenOrderId = trade.OrderId
                    },
                    OpenTrades = new List<PriceLevelItem>
                            {
                                new PriceLevelItem{ Price = trade.Price, Size = trade.Quantity}
                            }
                };
                _positions[trade.OrderId] = pos1;
                SendMessage(new MessageOpenPosition(pos1.Position.SymbolId)
                {
                    AccountId = trade.AccountId,
                    OpenPrice = pos1.Position.OpenPrice,
                    PositionId = pos1.Position.PositionId,
                    Quantity = pos1.Position.Quantity,
                    Side = pos1.Position.Side,
                    OpenTime = pos1.Position.OpenTime,
                    OpenOrderId = pos1.Position.OpenOrderId
                });

                // Charges an opening fee on the full quantity, and NetPnl holds only that fee.
                trade.PositionImpactType = PositionImpactType.Open;

                var fee = FeeModel?.CalculateFees(trade.Quantity, trade.PositionImpactType, trade.Price) ?? 0;

                trade.Fee = new PnLItem() { Value = fee, AssetID = Symbol.QuotingCurrencyAssetID };
                trade.NetPnl = new PnLItem() { Value = fee, AssetID = Symbol.QuotingCurrencyAssetID };
            }
        }

        /// <summary>
        /// Swaps for unknown position ids are dropped.
        /// </summary>
        internal override void AddSwap(string positionId, double swap)
        {
            if (!_positions.TryGetValue(positionId, out var state))
            {
                return;
            }

            // Swaps accumulate on the last computed floating profit; it is null until
            // UpdateUnrealizedPnL has run for this position, so an empty one is started here.
            if (state.UnrealizedPl is null)
            {
                state.UnrealizedPl = new PnL
                {
                    GrossPnL = new PnLItem { Value = 0, AssetID = Symbol.QuotingCurrencyAssetID },
                    NetPnL = new PnLItem { Value = 0, AssetID = Symbol.QuotingCurrencyAssetID },
                    Fee = new PnLItem { Value = 0, AssetID = Symbol.QuotingCurrencyAssetID },
                    Swaps = new PnLItem { Value = 0, AssetID = Symbol.QuotingCurrencyAssetID }
                };
            }

            state.UnrealizedPl.Swaps.Value += swap;
        }

        internal override void UpdateUnrealizedPnL(DomWrapper dom)
        {
            // With no positions, one last report is published with the old total and null, and
            // then _pl is cleared so later calls publish nothing.
            if (!_positions.Any())
            {
                if (_pl is null)
                {
                    return;
                }

                base.PublishPnL(SenderId, _pl, null);
                _pl = null;
                return;
            }

            // Builds a fresh total in the quoting currency that sums each position's floating PnL.
            var allPl = new PnL
            {
                GrossPnL = new PnLItem { Value = 0, AssetID = Symbol.QuotingCurrencyAssetID },
                NetPnL = new PnLItem { Value = 0, AssetID = Symbol.QuotingCurrencyAssetID },
                Fee = new PnLItem { Value = 0, AssetID = Symbol.QuotingCurrencyAssetID },
                Swaps = new PnLItem { Value = 0, AssetID = Symbol.QuotingCurrencyAssetID }
            };

            foreach (var state in _positions.Values)
            {
                // Previous swaps are handed to CalculatePnL so accumulated swaps survive the
                // recomputation. A position with no PnL yet starts from 0.
                state.UnrealizedPl = CalculatePnL(state.Position, dom, state.UnrealizedPl?.Swaps.Value ?? 0);
                allPl.GrossPnL.Value += state.UnrealizedPl.GrossPnL.Value;
                allPl.NetPnL.Value += state.UnrealizedPl.NetPnL.Value;
                allPl.Fee.Value += state.UnrealizedPl.Fee.Value;
                allPl.Swaps.Value += state.UnrealizedPl.Swaps.Value;
            }

            // Publishes the previous total alongside the new one, then stores the new one for the
            // next call.
            PublishPnL(SenderId, _pl, allPl);
            _pl = allPl;
        }


        /// <summary>
        /// Positions are keyed by their opening order id, so an order id maps to itself.
        /// </summary>
        internal override string GetPositionId(string orderId) => orderId;

        /// <summary>
        /// Announces a close for each position and forgets them all. No trades, fees or realized
        /// PnL are produced, and _pl is left for UpdateUnrealizedPnL to flush.
        /// </summary>
        internal override void CloseAllPositions()
        {
            foreach (var position in AllPositions)
            {
                SendMessage(new MessageClosePosition { PositionId = position.PositionId });
            }
            _positions.Clear();
        }


    }

}

/*
 * Aggregates the open positions and working orders that belong to one account and one instrument
 * into nullable totals for a ladder view: quantities, side flags, several profit-and-loss figures,
 * average open price, break-even and liquidation price. Recalculate is the single entry point. It
 * clears the values with Reset, stores the instrument and account, filters the global
 * Core.Instance collections with IsMatchingPosition and IsMatchingOrder, then folds the matching
 * positions in one loop. A value stays null when there is nothing to compute for it.
 * PositionsCountChanged fires whenever the number of matching positions differs from the previous
 * call.
 */
using System;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.LadderView.Renderers.PositionIfoRenderer
{
    public class PositionInfoDataObject
    {
        /// <summary>
        /// Backing fields for the read-only properties; each nullable value is null after Reset and
        /// stays null until Recalculate computes it.
        /// </summary>
        private double? _plNetByCurrency;
        private double? _plNetByCurrencyPercent;
        private double? _plGrossByCurrency;
        private double? _plGrossByCurrencyPercent;
        private double? _plByTicks;
        private double? _plByTicksQty;
        private double? _plNetByPoints;
        private double? _plNetByPointsQty;
        private double? _netQty;
        private decimal? _longQty;
        private decimal? _shortQty;
        private double? _averageOpenPrice;
        private double? _breakEven;
        private double? _liquidationPrice;
        private double? _buyOrdersCount;
        private double? _sellOrdersCount;
        private bool _allInShort;
        private bool _allInLong;
        private Account _account;
        private Asset _assetNet;
        private Asset _assetGross;
        /// <summary>
        /// Not cleared by Reset, so it holds the previous call's count; Recalculate compares
        /// against it to decide whether to raise PositionsCountChanged.
        /// </summary>
        private int _positionsCount;
        private Symbol _instrument;
        /// <summary>
        /// Also survives Reset; it is only refreshed when a non-null Instrument is assigned.
        /// </summary>
        private bool _allowLiquidationPrice;

        public double? PLNetByCurrency
        {
            get { return _plNetByCurrency; }
            private set { _plNetByCurrency = value; }
        }

        public double? PLNetByCurrencyPercent
        {
            get { return _plNetByCurrencyPercent; }
            private set { _plNetByCurrencyPercent = value; }
        }

        public double? PLGrossByCurrency
        {
            get { return _plGrossByCurrency; }
            private set { _plGrossByCurrency = value; }
        }

        public double? PLGrossByCurrencyPercent
        {
            get { return _plGrossByCurrencyPercent; }
            private set { _plGrossByCurrencyPercent = value; }
        }

        public double? PLByTicks
        {
            get { return _plByTicks; }
            private set { _plByTicks = value; }
        }

        public double? PLByTicksQty
        {
            get { return _plByTicksQty; }
            private set { _plByTicksQty = value; }
        }

        public double? PLNetByPoints
        {
            get { return _plNetByPoints; }
            private set { _plNetByPoints = value; }
        }

        public double? PLNetByPointsQty
        {
            get { return _plNetByPointsQty; }
            private set { _plNetByPointsQty = value; }
        }

        public double? NetQty
        {
            get { return _netQty; }
            private set { _netQty = value; }
        }

        public decimal? LongQTY
        {
            get { return _longQty; }
            private set { _longQty = value; }
        }

        public decimal? ShortQTY
        {
            get { return _shortQty; }
            private set { _shortQty = value; }
        }

        public double? AverageOpenPrice
        {
            get { return _averageOpenPrice; }
            private set { _averageOpenPrice = value; }
        }

        public double? BreakEven
        {
            get { return _breakEven; }
            private set { _breakEven = value; }
        }

        public double? LiquidationPrice
        {
            get { return _liquidationPrice; }
            private set { _liquidationPrice = value; }
        }

        public double? BuyOrdersCount
        {
            get { return _buyOrdersCount; }
            private set { _buyOrdersCount = value; }
        }

        public double? SellOrdersCount
        {
            get { return _sellOrdersCount; }
            private set { _sellOrdersCount = value; }
        }

        /// <summary>
        /// Current position side
        /// true - short
        /// false - flat/long
        /// </summary>
        public bool AllInShort
        {
            get { return _allInShort; }
            private set { _allInShort = value; }
        }

        /// <summary>
        /// Current position side
        /// true - long
        /// false - flat/short
        /// </summary>
        public bool AllInLong
        {
            get { return _allInLong; }
            private set { _allInLong = value; }
        }

        public Symbol Instrument
        {
            get { return _instrument; }
            // Assigning an instrument asks the rules manager whether liquidation price is allowed
            // on that instrument's connection; assigning null leaves the previous flag in place.
            set
            {
                _instrument = value;
                if (_instrument != null)
                {
                    AllowLiquidationPrice = Core.Instance.RulesManager.IsAllowed(KnownRules.AllowLiquidationPrice, _instrument.ConnectionId).Status == TradingOperationStatus.OK;
                }
            }
        }

        public Account Account
        {
            get { return _account; }
            private set { _account = value; }
        }

        /// <summary>
        /// The instrument's netting type wins unless it is Default; otherwise the account's type is
        /// used, and Default when there is no account.
        /// </summary>
        private NettingType CurrentNettingType
        {
            get
            {
                if (Instrument != null && Instrument.NettingType != NettingType.Default)
                    return Instrument.NettingType;

                return Account?.NettingType ?? NettingType.Default;
            }
        }

        public Asset AssetNet
        {
            get { return _assetNet; }
            private set { _assetNet = value; }
        }

        public Asset AssetGross
        {
            get { return _assetGross; }
            private set { _assetGross = value; }
        }

        public int PositionsCount
        {
            get { return _positionsCount; }
            private set { _positionsCount = value; }
        }

        public bool AllowLiquidationPrice
        {
            get { return _allowLiquidationPrice; }
            private set { _allowLiquidationPrice = value; }
        }

        /// <summary>
        /// Public delegate field rather than an event, so any holder can replace it; Recalculate
        /// invokes it only when the matching position count changes.
        /// </summary>
        public Action PositionsCountChanged;

        public void Recalculate(Symbol instr, Account acc)
        {
            // Clearing first guarantees that no figure from an earlier instrument or account
            // survives the early returns below.
            Reset();
            Instrument = instr;
            Account = acc;

            if (Instrument == null || Account == null)
                return;

            // Becase calculations required heavy process, prevent check if instrument not displayed
            if (Instrument.State == BusinessObjectState.Hidden)
                return;

            // ToList snapshots the filtered collections so the loop works on a fixed list; both
            // filters read the Instrument and Account assigned just above.
            var positions = Core.Instance.Positions.Where(IsMatchingPosition).ToList();
            var orders = Core.Instance.Orders.Where(IsMatchingOrder).ToList();

            if (orders != null)
            {
                // These sum order quantities per side, not order counts; buy orders of 2 and 3
                // lots give BuyOrdersCount 5.
                BuyOrdersCount = orders.Where(x => x.Side == Side.Buy).Sum(x => x.TotalQuantity);
                SellOrdersCount = orders.Where(x => x.Side == Side.Sell).Sum(x => x.TotalQuantity);
            }
            else
            {
                BuyOrdersCount = null;
                SellOrdersCount = null;
            }

            if (positions == null)
                return;

            // The count is compared before the zero check below, so dropping from some positions
            // to none still raises the event.
            if (positions.Count != PositionsCount)
            {
                PositionsCount = positions.Count;
                PositionsCountChanged?.Invoke();
            }

            if (PositionsCount == 0)
                return;

            // buyPrice and sellPrice collect quantity-weighted open prices for the averages
            // computed after the loop.
            var buyQty = 0d;
            var sellQty = 0d;
            var buyPrice = 0d;
            var sellPrice = 0d;
            var pnlTicksSum = 0d;
            var pnlTicksSummQty = 0d;
            var pnlNetPoints = 0d;
            var pnlNetPointsQty = 0d;
            var pnlGrossSumm = 0d;
            var pnlGrossPercent = 0d;
            var hasNetPNL = false;
            var hasGrossPNL = false;
            var travUnitBuy = 0.0;
            var travUnitSell = 0.0;

            foreach (var position in positions)
            {
                if (position.Side == Side.Buy)
                {
                    buyQty += position.Quantity;
                    buyPrice += position.OpenPrice * position.Quantity;
                }
                else
                {
                    sellQty += position.Quantity;
                    sellPrice += position.OpenPrice * position.Quantity;
                }

                // pnlTicksSum adds each position's tick PnL as is, while pnlTicksSummQty weights
                // it by quantity.
                pnlTicksSum += position.GrossPnLTicks;
                pnlTicksSummQty += position.GrossPnLTicks * position.Quantity;

                // Points are computed for every position whatever its side; travUnitBuy sums raw
                // points and travUnitSell the quantity-weighted points, which become PLNetByPoints
                // and PLNetByPointsQty.
                travUnitBuy += position.Symbol.CalculatePoints(position.Side, position.CurrentPrice, position.OpenPrice);
                travUnitSell += position.Symbol.CalculatePoints(position.Side, position.CurrentPrice, position.OpenPrice) * position.Quantity;

                // Net PnL value and percent accumulate here and later become PLNetByCurrency and
                // its percent; AssetNet is overwritten, so the last position carrying net PnL sets
                // it.
                if (position.NetPnL is not null)
                {
                    hasNetPNL = true;
                    AssetNet = position.NetPnL.Asset;
                    pnlGrossSumm += position.NetPnL.Value;
                    pnlGrossPercent += position.NetPnL.ValuePercent;
                }

                // Gross PnL value and percent accumulate here and later become PLGrossByCurrency
                // and its percent; AssetGross takes the last position's asset.
                if (position.GrossPnL is not null)
                {
                    hasGrossPNL = true;
                    AssetGross = position.GrossPnL.Asset;
                    pnlNetPoints += position.GrossPnL.Value;
                    pnlNetPointsQty += position.GrossPnL.ValuePercent;
                }

                // NaN marks a missing liquidation price and is skipped; among the rest, the last
                // position in the list wins.
                if (!double.IsNaN(position.LiquidationPrice))
                {
                    LiquidationPrice = position.LiquidationPrice;
                }
            }

            var quantity = buyQty - sellQty;
            NetQty = quantity;

            // With any netting other than Off, the side follows the net quantity: buy 3 and sell 1
            // gives 2, so AllInLong. With netting Off, a flag is set only when the other side is
            // empty, and the per-side quantities are published; under netting LongQTY and ShortQTY
            // stay null.
            if (CurrentNettingType != NettingType.Off)
            {
                AllInShort = quantity < 0 ? true : false;
                AllInLong = quantity > 0 ? true : false;
            }
            else
            {
                AllInShort = sellQty > 0 && buyQty == 0;
                AllInLong = buyQty > 0 && sellQty == 0;

                ShortQTY = (decimal)sellQty;
                LongQTY = (decimal)buyQty;
            }

            // In Points offset mode ticks are converted with TickSize: 8 ticks at 0.25 give 2.
            if (OffsetModeSetting.Instance.OffsetMode == OffsetModeView.Points)
                PLByTicks = pnlTicksSum * Instrument.TickSize;
            else
                PLByTicks = pnlTicksSum;

            PLByTicksQty = pnlTicksSummQty;
            PLNetByPoints = travUnitBuy;
            PLNetByPointsQty = travUnitSell;

            if (hasNetPNL)
            {
                PLNetByCurrency = pnlGrossSumm;
                PLNetByCurrencyPercent = pnlGrossPercent;
            }

            if (hasGrossPNL)
            {
                PLGrossByCurrency = pnlNetPoints;
                PLGrossByCurrencyPercent = pnlNetPointsQty;
            }

            // Weighted over both sides together: buy 2 at 100 and sell 1 at 106 give (200 + 106) /
            // 3 = 102. A net quantity of zero leaves the value null.
            if (quantity != 0)
            {
                AverageOpenPrice = (buyPrice + sellPrice) / (buyQty + sellQty);
            }

            // Net cost divided by net quantity: buy 3 at 100 and sell 1 at 104 give (300 - 104) /
            // 2 = 98. A negative result, as with buy 1 at 100 and sell 2 at 40, which gives (100 -
            // 80) / -1 = -20, is replaced by null.
            if (NetQty.HasValue && NetQty != 0)
            {
                BreakEven = (buyPrice - sellPrice) / NetQty;
                if (BreakEven < 0)
                    BreakEven = null;
            }
        }

        /// <summary>
        /// Resets only the computed figures; Instrument, Account, AssetNet, AssetGross,
        /// PositionsCount and AllowLiquidationPrice keep their earlier values.
        /// </summary>
        private void Reset()
        {
            PLNetByCurrency = null;
            PLNetByCurrencyPercent = null;
            PLGrossByCurrency = null;
            PLGrossByCurrencyPercent = null;
            PLByTicks = null;
            PLByTicksQty = null;
            PLNetByPoints = null;
            PLNetByPointsQty = null;
            NetQty = null;
            LongQTY = null;
            ShortQTY = null;
            AverageOpenPrice = null;
            BreakEven = null;
            LiquidationPrice = null;
            BuyOrdersCount = null;
            SellOrdersCount = null;
            AllInShort = false;
            AllInLong = false;
        }

        /// <summary>
        /// A position matches on connection id, account id and instrument identity via IsSameAs;
        /// Account and Instrument must be non-null, which Recalculate checks before filtering.
        /// </summary>
        private bool IsMatchingPosition(Position a)
        {
            return a.ConnectionId == Account.ConnectionId && a.Account.Id == Account.Id && Instrument.IsSameAs(a.Symbol);
        }

        /// <summary>
        /// Uses the same three criteria as IsMatchingPosition, so the order totals and the
        /// positions cover the same account and instrument.
        /// </summary>
        private bool IsMatchingOrder(Order a)
        {
            return a.ConnectionId == Account.ConnectionId && a.Account.Id == Account.Id && Instrument.IsSameAs(a.Symbol);
        }
    }
}

/*
 * Models one locally held closing order, either a stop loss or a take profit, for a position. It
 * derives a trigger price from a basis price, a configured value and a measurement mode, and
 * registers a LocalOrder with the platform's local order store. When TryExecute sees the market
 * cross that price, it sends a real reduce-only order on the opposite side and removes the local
 * order. Initialize must run after construction and after GroupId is set. The CalculatedPrice
 * setter pushes later price changes into the local order, and edits made through the local order
 * flow back via its Updated event.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.LocalOrders;
using LocalBracketsPlacingStrategy.Extensions;


namespace LocalBracketsPlacingStrategy.Models
{
    internal class LocalBracket
    {
        /// <summary>
        /// Last computed trigger price; NaN means there is no usable price, which blocks both order
        /// price updates and execution.
        /// </summary>
        private double calculatedPrice;
        private double quantity;
        private double basisPrice;

        protected readonly LocalBracketsContext Context;
        protected LocalOrder LocalOrder;
        /// <summary>
        /// Set once the price was changed through the local order itself; from then on BasisPrice
        /// changes no longer recompute the price, so that edit is kept.
        /// </summary>
        private bool wasModifiedManually;


        public double Value { get; set; }
        public string GroupId { get; set; }
        public CloseOrderType Type { get; }

        protected double CalculatedPrice
        {
            get => calculatedPrice;
            set
            {
                // Skips logging and order updates when nothing changed; since NaN never equals
                // itself, assigning NaN again still passes this check and logs.
                if (calculatedPrice == value)
                    return;

                calculatedPrice = value;

                Context.Logger.LogInfo(FormatCalculatedPrice());
                // A NaN price is logged but never written into the local order.
                if (double.IsNaN(calculatedPrice))
                    return;

                UpdateLocalOrderPrice();
            }
        }

        public double Quantity
        {
            get => quantity;
            set
            {
                if (quantity == value)
                    return;

                quantity = value;

                // Before Initialize there is no local order, so the quantity is only stored here
                // and copied into the order later by CreateLocalOrder.
                if (LocalOrder == null)
                    return;

                LocalOrder.TotalQuantity = quantity;
            }
        }

        public double BasisPrice
        {
            get => basisPrice;
            set
            {
                if (basisPrice == value)
                    return;

                basisPrice = value;

                // After a manual edit the basis no longer drives the price, though the new basis
                // is still stored.
                if (wasModifiedManually)
                    return;

                CalculatedPrice = CalculatePrice();
            }
        }

        public string LocalOrderId => LocalOrder?.Id;


        /// <summary>
        /// Assignment order matters: Context, Type and Value must be set before BasisPrice, because
        /// its setter calls CalculatePrice. Fields start at zero, so a basisPrice of 0 hits the
        /// equality check and leaves CalculatedPrice at 0 instead of computing it.
        /// </summary>
        public LocalBracket(LocalBracketsContext context, CloseOrderType type, double value, double quantity, double basisPrice)
        {
            Context = context;
            Type = type;
            Value = value;
            Quantity = quantity;
            BasisPrice = basisPrice;
        }


        /// <summary>
        /// Must be called once, after GroupId is assigned, because CreateLocalOrder copies GroupId
        /// into the order.
        /// </summary>
        public void Initialize()
        {
            LocalOrder = CreateLocalOrder();
            LocalOrder.Updated += LocalOrderOnUpdated;
            Core.Instance.LocalOrders.AddOrder(LocalOrder);
            Core.Instance.Loggers.Log("Local " + FormatType() + " created", $"{LocalOrder}", LoggingLevel.Info);
        }


        /// <summary>
        /// Returns true only when the trigger condition is met, in which case Execute has already
        /// been attempted. The result does not say whether the real order was accepted.
        /// </summary>
        public virtual bool TryExecute(double marketPrice)
        {
            if (double.IsNaN(CalculatedPrice) || LocalOrder == null)
                return false;

            // For a Buy position the stop loss fires at or below the price and the take profit at
            // or above it; for Sell the directions flip. Any other side or type yields false.
            bool EnterPriceIsReached()
            {
                switch (Context.InitialParameters.Side)
                {
                    case Side.Buy:
                        {
                            if (Type == CloseOrderType.StopLoss)
                                return marketPrice <= CalculatedPrice;

                            if (Type == CloseOrderType.TakeProfit)
                                return marketPrice >= CalculatedPrice;

                            break;
                        }
                    case Side.Sell:
                        {
                            if (Type == CloseOrderType.StopLoss)
                                return marketPrice >= CalculatedPrice;

                            if (Type == CloseOrderType.TakeProfit)
                                return marketPrice <= CalculatedPrice;

                            break;
                        }
                }

                return false;
            }

            var isExecuted = EnterPriceIsReached();
            if (isExecuted)
                Execute();

            return isExecuted;
        }


        private void Execute()
        {
            if (LocalOrder == null)
                return;

            try
            {
                // The local stop is already the trigger, so once it fires the real order is sent
                // with market behavior rather than as another stop.
                var behavior = Context.BracketsBehavior;
                if (behavior == OrderTypeBehavior.Stop)
                    behavior = OrderTypeBehavior.Market;

                // The closing order goes to the opposite side with the local order's current
                // quantity and is marked reduce-only. Its type is the first allowed order type of
                // the symbol with the chosen behavior; FirstOrDefault gives a null id when none
                // matches.
                var parameters = new PlaceOrderRequestParameters
                {
                    Symbol = Context.InitialParameters.Symbol,
                    Account = Context.InitialParameters.Account,
                    Side = Context.InitialParameters.Side == Side.Buy ? Side.Sell : Side.Buy,
                    Quantity = LocalOrder.TotalQuantity,
                    OrderTypeId = Context.InitialParameters.Symbol.GetAlowedOrderTypes(OrderTypeUsage.Order)
                        .FirstOrDefault(ot => ot.Behavior == behavior)?.Id,
                    SendingSource = "Local " + FormatType(),
                    AdditionalParameters = new List<SettingItem>
                    {
                        new SettingItemBoolean("Reduce-Only", true)
                    }
                };

                // Only limit behavior gets the calculated price; every other behavior is sent
                // without one.
                if (behavior == OrderTypeBehavior.Limit)
                    parameters.Price = CalculatedPrice;


                Context.Logger.LogTrading($"Try execute {LocalOrder.OrderType.Name}: {parameters.Symbol}, {parameters.Side}, {Context.InitialParameters.Symbol.FormatQuantity(parameters.Quantity)}");
                var result = Core.Instance.PlaceOrder(parameters);
                // A failed placement is both logged and raised as a platform alert.
                if (result.Status == TradingOperationResultStatus.Success)
                {
                    Context.Logger.LogTrading(LocalOrder.OrderType.Name + " executed successfully.");
                    return;
                }

                var message = LocalOrder.OrderType.Name + " execution error: " + result.Message;
                Context.Logger.LogError(message);
                Core.Instance.Alert(message);
            }
            finally
            {
                // The local order is removed whether placement succeeded, failed or threw, so a
                // bracket fires at most once.
                RemoveLocalOrder();
            }
        }


        /// <summary>
        /// Example with Percentage: a Buy position, TakeProfit, BasisPrice 100 and Value 2 give
        /// direction 1 and 100 + 100 × 2 / 100 = 102. The matching stop loss gets direction -1 and
        /// 98. The result is then rounded to the symbol's tick size.
        /// </summary>
        protected double CalculatePrice()
        {
            if (double.IsNaN(BasisPrice))
                return double.NaN;

            // +1 puts the price above the basis (Buy take profit, Sell stop loss); -1 puts it
            // below.
            var direction =
                Context.InitialParameters.Side == Side.Buy && Type == CloseOrderType.TakeProfit ||
                Context.InitialParameters.Side == Side.Sell && Type == CloseOrderType.StopLoss ? 1 : -1;

            // Offset shifts the basis by the signed Value through the symbol. Absolute uses Value
            // as the price itself and ignores both basis and direction. An unknown mode gives NaN.
            var calculatedPrice = Context.Measurement switch
            {
                LocalBracketsMeasurement.Offset => Context.InitialParameters.Symbol.CalculatePrice(BasisPrice, direction * Value),
                LocalBracketsMeasurement.Percentage => BasisPrice + direction * BasisPrice * Value / 100,
                LocalBracketsMeasurement.Absolute => Value,
                _ => double.NaN
            };

            return Context.InitialParameters.Symbol.RoundPriceToTickSize(calculatedPrice);
        }


        /// <summary>
        /// Builds the local order on the side opposite the entry with the current quantity, group
        /// id and order type. The rules switch off changing time in force and amount, and attaching
        /// SL or TP to it.
        /// </summary>
        protected virtual LocalOrder CreateLocalOrder()
        {
            var localOrder = new LocalOrder
            {
                Symbol = Context.InitialParameters.Symbol,
                Account = Context.InitialParameters.Account,
                Side = Context.InitialParameters.Side == Side.Buy ? Side.Sell : Side.Buy,
                TotalQuantity = Quantity,
                GroupId = GroupId,
                OrderType = GetOrderType()
            };

            localOrder.Rules.SetRule("Allow modify tif", false);
            localOrder.Rules.SetRule("Allow modify amount", false);
            localOrder.Rules.SetRule("Allow SL", false);
            localOrder.Rules.SetRule("Allow TP", false);

            // Only limit and stop behaviors get a price at creation here; market, trailing stop
            // and stop limit orders are created without one.
            switch (localOrder.OrderType.Behavior)
            {
                case OrderTypeBehavior.Limit:
                    localOrder.Price = CalculatedPrice;
                    break;
                case OrderTypeBehavior.Stop:
                    localOrder.TriggerPrice = CalculatedPrice;
                    break;
            }

            return localOrder;
        }


        /// <summary>
        /// Reads the price back from the field that matches the order's behavior; for other
        /// behaviors the current price is kept, which makes the method a no-op. When the order
        /// already holds CalculatedPrice it returns early, so wasModifiedManually is set only when
        /// the order reports a different price.
        /// </summary>
        protected virtual void LocalOrderOnUpdated(IOrder order)
        {
            var calculatedPrice = order.OrderType.Behavior switch
            {
                OrderTypeBehavior.Limit => order.Price,
                OrderTypeBehavior.Stop => order.TriggerPrice,
                _ => CalculatedPrice
            };
           
            if (CalculatedPrice == calculatedPrice)
                return;

            CalculatedPrice = calculatedPrice;
            wasModifiedManually = true;

            LogOnModified();
        }


        /// <summary>
        /// After the order is gone, a further call logs nothing and changes nothing.
        /// </summary>
        public void Cancel()
        {
            if (LocalOrder != null)
            {
                Context.Logger.LogTrading(FormatCalculatedPrice() + " cancelled");
                Core.Instance.Loggers.Log("Local " + FormatType() + " cancelled", $"{LocalOrder}", LoggingLevel.Info);
            }

            RemoveLocalOrder();
        }


        protected virtual OrderType GetOrderType()
        {
            // Each order type allows only the default time in force; any behavior not listed
            // throws ArgumentOutOfRangeException.
            return Context.BracketsBehavior switch
            {
                OrderTypeBehavior.Market => new MarketOrderType(new[] { default(TimeInForce) }),
                OrderTypeBehavior.Limit => new LimitOrderType(new[] { default(TimeInForce) }),
                OrderTypeBehavior.Stop => new StopOrderType(new[] { default(TimeInForce) }),
                OrderTypeBehavior.TrailingStop => new TrailingStopOrderType(new[] { default(TimeInForce) }),
                OrderTypeBehavior.StopLimit => new StopLimitOrderType(new[] { default(TimeInForce) }),
                
                _ => throw new ArgumentOutOfRangeException()
            };
        }


        private void UpdateLocalOrderPrice()
        {
            if (LocalOrder == null)
                return;

            // Stop and trailing stop orders are priced by their trigger and all others by Price,
            // while CreateLocalOrder sets no price for trailing stop orders.
            switch (LocalOrder.OrderType.Behavior)
            {
                case OrderTypeBehavior.Stop:
                case OrderTypeBehavior.TrailingStop:
                    LocalOrder.TriggerPrice = CalculatedPrice;
                    break;
                default:
                    LocalOrder.Price = CalculatedPrice;
                    break;
            }
        }


        /// <summary>
        /// The id is captured, and the handler detached and the reference cleared, before
        /// RemoveOrder runs. LocalOrderId is therefore already null while the store removes the
        /// order, so id comparisons against this bracket no longer match.
        /// </summary>
        private void RemoveLocalOrder()
        {
            if (LocalOrder != null)
            {
                var id = LocalOrder.Id;

                LocalOrder.Updated -= LocalOrderOnUpdated;
                LocalOrder = null;

                Core.Instance.LocalOrders.RemoveOrder(id);
            }
        }


        private string FormatCalculatedPrice()
        {
            // With no symbol available, the text ends after "price = " with nothing following.
            return FormatType() + " price = " + Context?.InitialParameters?.Symbol?.FormatPrice(CalculatedPrice);
        }


        public string FormatValue()
        {
            return FormatValue(Value, Context.Measurement, Context.InitialParameters.Symbol);
        }


        /// <summary>
        /// Offset is shown in ticks, Percentage with a percent sign, and Absolute as a formatted
        /// price. A null symbol yields null for Offset and Absolute, and an unknown measurement
        /// always yields null.
        /// </summary>
        public static string FormatValue(double value, LocalBracketsMeasurement measurement, Symbol symbol)
        {
            return measurement switch
            {
                LocalBracketsMeasurement.Offset => symbol?.FormatOffset(value, "ticks"),
                LocalBracketsMeasurement.Percentage => $"{value}%",
                LocalBracketsMeasurement.Absolute => symbol?.FormatPrice(value),
                _ => null
            };
        }


        private string FormatType()
        {
            // Every type other than StopLoss is labelled TP.
            return Type == CloseOrderType.StopLoss ? "SL" : "TP";
        }


        protected void LogOnModified()
        {
            Core.Instance.Loggers.Log("Local " + FormatType() + " modified", $"{LocalOrder}", LoggingLevel.Info);
        }
    }
}

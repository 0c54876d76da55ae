/*
 * Splits one incoming limit or stop order into a grid of orders stepped away from its fill price,
 * and can add one opposite-side stop-loss beyond the furthest level. OnPlaceOrder first calls
 * Validate. Validate checks the symbol and order type, fills the per-level quantities through
 * TryDistributeQuantities and FindProgressionItems, finds a stop order type when a stop-loss is
 * wanted, and gets the base price. Each level's price then comes from CalculatePrice, which moves
 * away from the base in ticks or percent. The fields are loaded through the Settings setter and
 * read during placement.
 */
using OrdersGridPlacingStrategy.Misc;
using OrdersGridPlacingStrategy.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Modules;
using TradingPlatform.BusinessLayer.Utils;

namespace OrdersGridPlacingStrategy
{
    public class OrdersGridPlacingStrategy : OrderPlacingStrategy
    {
        private int ordersCount;
        private PriceStepMeasurement priceStepMeasurement;
        /// <summary>
        /// Distance between neighbouring levels, in the unit chosen by priceStepMeasurement; level
        /// i sits i * priceStep from the base price.
        /// </summary>
        private double priceStep;
        /// <summary>
        /// Milliseconds to wait after each order is sent; 0 sends all orders in one batch call.
        /// </summary>
        private int placementDelay;
        private QuantityDistribution quantityDistribution;
        /// <summary>
        /// Ratio of the largest to the smallest level quantity for both pyramid distributions; 2
        /// makes the largest level twice the smallest.
        /// </summary>
        private double pyramidSlope;
        private bool isStopLossEnabled;
        /// <summary>
        /// Distance of the stop-loss trigger beyond the furthest level, in the same unit as
        /// priceStep.
        /// </summary>
        private double stopLossOffset;

        public override IList<SettingItem> Settings
        {
            get
            {
                // Appends this strategy's items to the base list. The numeric constructor argument
                // and SortIndex order the items on screen.
                var list = base.Settings;

                var tickSelectItem = new SelectItem(loc._("Ticks"), (int)PriceStepMeasurement.Ticks);
                var percentageSelectItem = new SelectItem(loc._("Percentage"), (int)PriceStepMeasurement.Percentage);
                // This single relation instance is attached to both priceStep and stopLossOffset,
                // so both change units together when the measurement selector changes.
                var settingItemValueFormattingRelation = new SettingItemValueFormattingRelation(nameof(priceStepMeasurement), tickSelectItem, percentageSelectItem);

                var flatSelectItem = new SelectItem(loc._("Flat"), (int)QuantityDistribution.Flat);
                var pyramidSelectItem = new SelectItem(loc._("Pyramid"), (int)QuantityDistribution.Pyramid);
                var invertedPyramidSelectItem = new SelectItem(loc._("Inverted pyramid"), (int)QuantityDistribution.InvertedPyramid);

                list.Add(new SettingItemInteger(nameof(ordersCount), ordersCount, 10)
                {
                    Text = loc._("Orders count"),
                    Minimum = 1,
                    Maximum = 100
                });

                list.Add(new SettingItemSelectorLocalized(nameof(priceStepMeasurement), (int)priceStepMeasurement, new List<SelectItem> { tickSelectItem, percentageSelectItem }, 20)
                {
                    Text = loc._("Price step measurement"),
                });

                list.Add(new SettingItemDouble(nameof(priceStep), priceStep, 30)
                {
                    Text = loc._("Price step"),
                    Relation = settingItemValueFormattingRelation
                });

                list.Add(new SettingItemInteger(nameof(placementDelay), placementDelay, 33)
                {
                    Text = loc._("Placement delay"),
                    Minimum = 0,
                    Maximum = 60 * 1000,
                    Increment = 1,
                    Dimension = loc._("ms")
                });

                list.Add(new SettingItemSelectorLocalized(nameof(quantityDistribution), (int)quantityDistribution,
                    new List<SelectItem> { flatSelectItem, pyramidSelectItem, invertedPyramidSelectItem }, 0)
                {
                    Text = loc._("Quantity distribution"),
                    Description = "Defines how exactly quantity will be distributed across all levels",
                    SortIndex = 35
                });

                // Shown only when one of the two pyramid distributions is selected.
                list.Add(new SettingItemDouble(nameof(pyramidSlope), pyramidSlope, 0)
                {
                    Text = loc._("Pyramid slope"),
                    Description = loc._("Ratio between minimum and maximum quantity value"),
                    Relation = new SettingItemRelationVisibility(nameof(quantityDistribution), pyramidSelectItem, invertedPyramidSelectItem),
                    SortIndex = 37,
                    Minimum = 1.5,
                    Maximum = 100,
                    Increment = 0.1,
                    DecimalPlaces = 1
                });

                list.Add(new SettingItemBoolean(nameof(isStopLossEnabled), isStopLossEnabled, 40)
                {
                    Text = loc._("Place SL (Only limit order)"),
                });

                // Visible only while the stop-loss checkbox is on, and formatted like priceStep
                // through the shared relation.
                list.Add(new SettingItemDouble(nameof(stopLossOffset), stopLossOffset, 50)
                {
                    Text = loc._("SL price"),
                    Relation = new SettingItemMultipleRelation(
                        new SettingItemRelationVisibility(nameof(isStopLossEnabled), true),
                        settingItemValueFormattingRelation)
                });

                return list;
            }
            set
            {
                // Each field is read back by its setting name, and a missing entry keeps the
                // current value. Enums are stored as ints, matching the SelectItem values used in
                // the getter.
                ordersCount = value.GetValueOrDefault(ordersCount, nameof(ordersCount));
                priceStepMeasurement = (PriceStepMeasurement)value.GetValueOrDefault((int)priceStepMeasurement, nameof(priceStepMeasurement));
                priceStep = value.GetValueOrDefault(priceStep, nameof(priceStep));
                placementDelay = value.GetValueOrDefault(placementDelay, nameof(placementDelay));
                quantityDistribution = (QuantityDistribution)value.GetValueOrDefault((int)quantityDistribution, nameof(quantityDistribution));
                pyramidSlope = value.GetValueOrDefault(pyramidSlope, nameof(pyramidSlope));
                isStopLossEnabled = value.GetValueOrDefault(isStopLossEnabled, nameof(isStopLossEnabled));
                stopLossOffset = value.GetValueOrDefault(stopLossOffset, nameof(stopLossOffset));
            }
        }

        /// <summary>
        /// The defaults give five flat levels one tick apart with no delay. Stop-loss stays off
        /// with a zero offset because those fields keep their default values.
        /// </summary>
        public OrdersGridPlacingStrategy() : base()
        {
            this.Name = "Orders grid";
            this.ordersCount = 5;
            this.priceStepMeasurement = PriceStepMeasurement.Ticks;
            this.priceStep = 1;
            this.placementDelay = 0;
            this.quantityDistribution = QuantityDistribution.Flat;
            this.pyramidSlope = 2;
        }

        protected override void OnPlaceOrder(PlaceOrderRequestParameters request)
        {
            // Validate throws on any rejected request. Nothing below runs unless the order type is
            // limit or stop, the quantities were distributed, and a base price exists.
            Validate(request, out double basePrice, out double[] gridQuantities, out OrderType stopLossOrderType);

            var orderPrices = new double[ordersCount];

            // Level 0 sits at the base price itself. For example, a buy limit at 100 with a 1%
            // step and 3 orders gives 100, 99 and 98.
            for (int i = 0; i < ordersCount; i++)
                orderPrices[i] = CalculatePrice(request.Symbol, request.Side, request.OrderType!.Behavior, basePrice, i * priceStep);

            var requests = new List<PlaceOrderRequestParameters>();

            for (var i = 0; i < ordersCount; i++)
            {
                var price = orderPrices[i];
                var quantity = gridQuantities[i];

                // Each level is a clone of the incoming request, so its other parameters carry
                // over. Only the quantity and the price field that matches the behavior are
                // replaced.
                var preRequest = (PlaceOrderRequestParameters)request.Clone();

                if (request.OrderType!.Behavior == OrderTypeBehavior.Limit)
                {
                    preRequest.Price = price;
                }
                else
                {
                    preRequest.TriggerPrice = price;
                }

                preRequest.Quantity = quantity;
                requests.Add(preRequest);
            }

            if (isStopLossEnabled && request.OrderType!.Behavior != OrderTypeBehavior.Stop)
            {
                var slRequest = request.Clone() as PlaceOrderRequestParameters;
                if (slRequest != null)
                {
                    slRequest.Side = request.Side == Side.Buy ? Side.Sell : Side.Buy;
                    slRequest.OrderTypeId = stopLossOrderType.Id;
                    // The trigger is offset from the furthest level using the original side and
                    // behavior. For a buy limit grid, that puts it below the lowest buy, while the
                    // stop-loss itself sells.
                    slRequest.TriggerPrice = CalculatePrice(request.Symbol, request.Side, request.OrderType!.Behavior, orderPrices.Last(), stopLossOffset);

                    requests.Add(slRequest);
                }
            }

            // With no delay, all requests go out in one call. Otherwise they are sent one at a
            // time in list order, grid levels first and the stop-loss last.
            if (placementDelay == 0)
            {
                Core.Instance.PlaceOrders(requests);
            }
            else
            {
                foreach (var newRequest in requests)
                {
                    // Cancellation is checked before each order, so orders already sent stay
                    // placed. A cancel during the wait makes Wait throw instead of reaching this
                    // return.
                    if (request.CancellationToken.IsCancellationRequested)
                        return;

                    Core.Instance.PlaceOrder(newRequest);
                    Task.Delay(placementDelay, request.CancellationToken).Wait(request.CancellationToken);
                }
            }
        }

        protected override void OnCancel()
        {
        }

        public override string FormatParameters()
        {
            // The step is shown as a bare number without its unit.
            return $"{this.ordersCount} orders with {this.priceStep} price step";
        }

        /// <summary>
        /// Checks run in a fixed order and throw on the first failure. The stop-loss order type is
        /// looked up only when stop-loss is on; otherwise it stays null.
        /// </summary>
        private void Validate(OrderRequestParameters request, out double basePrice, out double[] gridQuantities, out OrderType? stopLossOrderType)
        {
            basePrice = 0;
            gridQuantities = null!;
            stopLossOrderType = null;

            var symbol = request.Symbol;
            var orderType = request.OrderType;

#pragma warning disable CA2208
            if (symbol == null)
                throw new ArgumentNullException("symbol");

            if (orderType == null)
                throw new ArgumentNullException("orderType");

            var behavior = orderType.Behavior;
            // Only these two behaviors have arms in CalculatePrice's direction switch.
            if (behavior != OrderTypeBehavior.Limit &&
                behavior != OrderTypeBehavior.Stop)
                throw new ArgumentException("Only limit and stop orders are allowed");

            if (!TryDistributeQuantities(request, out gridQuantities!))
                throw new ArgumentException("Can't distribute quantity. Please, increase order's quantity or decrease orders count");

            if (isStopLossEnabled)
            {
                if (behavior == OrderTypeBehavior.Stop)
                    throw new ArgumentException("Cannot apply a stop loss to a stop order");

                // it's represents stop order in market terminology
                stopLossOrderType =
                    symbol.GetAlowedOrderTypes(OrderTypeUsage.Position)
                    .FirstOrDefault(ot => ot.Behavior == OrderTypeBehavior.Stop);

                if (stopLossOrderType == null)
                    throw new InvalidOperationException("Can't find stop order type for SL order");
            }

            // The base price is what the order type reports as its fill price for this request;
            // NaN means no price could be found.
            basePrice = orderType.GetFillPrice(request);
            if (double.IsNaN(basePrice))
                throw new InvalidOperationException("Can't find order price");
        }

        /// <summary>
        /// Fills one quantity per level. Returns false as soon as any level would fall below the
        /// symbol's minimum lot, which Validate turns into an exception.
        /// </summary>
        private bool TryDistributeQuantities(OrderRequestParameters request, out double[] quantities)
        {
            quantities = new double[ordersCount];

            switch (quantityDistribution)
            {
                case QuantityDistribution.Flat:
                    {
                        // Each level gets the request quantity divided by the count, rounded to
                        // the lot step. No remainder is reassigned, so the total equals this share
                        // times the count.
                        var flat = CoreMath.RoundToIncrement(request.Quantity / ordersCount, request.Symbol.LotStep);
                        if (flat < request.Symbol.MinLot)
                            return false;

                        for (int i = 0; i < quantities.Length; i++)
                        {
                            quantities[i] = flat;
                        }

                        return true;
                    }
                case QuantityDistribution.Pyramid:
                    {
                        // All progression terms except the last are rounded to the lot step. The
                        // last level takes whatever remains, so the levels add up to the request
                        // quantity exactly. Index 0, at the base price, gets the smallest share.
                        var progressionItems = FindProgressionItems(request.Quantity, ordersCount, pyramidSlope);

                        for (var i = 0; i < progressionItems.Length - 1; i++)
                        {
                            var item = progressionItems[i];
                            var itemValue = CoreMath.RoundToIncrement(item, request.Symbol.LotStep);

                            if (itemValue < request.Symbol.MinLot)
                                return false;

                            quantities[i] = itemValue;
                        }

                        var last = request.Quantity - quantities.Sum();

                        if (last < request.Symbol.MinLot)
                            return false;

                        quantities[quantities.Length - 1] = last;

                        return true;
                    }
                case QuantityDistribution.InvertedPyramid:
                    {
                        var progressionItems = FindProgressionItems(request.Quantity, ordersCount, pyramidSlope);

                        // Uses the same terms, written from the last index backwards. The furthest
                        // level gets the smallest share, and index 0, at the base price, takes the
                        // remainder as the largest share.
                        for (int i = 0, j = quantities.Length - 1; i < progressionItems.Length - 1 && j > 0; i++, j--)
                        {
                            var item = progressionItems[i];
                            var itemValue = CoreMath.RoundToIncrement(item, request.Symbol.LotStep);

                            if (itemValue < request.Symbol.MinLot)
                                return false;

                            quantities[j] = itemValue;
                        }

                        var first = request.Quantity - quantities.Sum();
                        if (first < request.Symbol.MinLot)
                            return false;

                        quantities[0] = first;

                        return true;
                    }
                default:
                    return true;
            }
        }

        /// <summary>
        /// Builds an arithmetic progression of count terms that sums to sum, with the last term
        /// equal to slope times the first. The mean, first * (1 + slope) / 2, must equal sum /
        /// count. For example, sum 10, count 4 and slope 2 give first 1.667, step 0.556, and terms
        /// 1.667, 2.222, 2.778 and 3.333.
        /// </summary>
        private static double[] FindProgressionItems(double sum, int count, double slope)
        {
            var first = sum * 2 / count / (slope + 1);
            var step = ((first * slope) - first) / (count - 1);

            var result = new double[count];
            for (var i = 0; i < count; i++)
            {
                result[i] = first + (i * step);
            }

            return result;
        }

        /// <summary>
        /// The direction sends buy limits and sell stops down, and buy stops and sell limits up. A
        /// tick offset is passed to Symbol.CalculatePrice, while a percent offset scales the price.
        /// The result is rounded to the symbol's tick size. Any side and behavior pair outside the
        /// four arms makes the switch expression throw.
        /// </summary>
        private double CalculatePrice(Symbol symbol, Side side,  OrderTypeBehavior orderTypeBehavior, double price, double offset)
        {
            var direction = (side, orderTypeBehavior) switch
            {
                (Side.Buy, OrderTypeBehavior.Limit) => -1,
                (Side.Buy, OrderTypeBehavior.Stop) => 1,
                (Side.Sell, OrderTypeBehavior.Limit) => 1,
                (Side.Sell, OrderTypeBehavior.Stop) => -1
            };

            var resultPrice = priceStepMeasurement switch
            {
                PriceStepMeasurement.Ticks => symbol.CalculatePrice(price, offset * direction),
                PriceStepMeasurement.Percentage => price + price * offset * direction / 100.0,
                _ => double.NaN
            };

            return symbol.RoundPriceToTickSize(resultPrice);
        }
    }
}

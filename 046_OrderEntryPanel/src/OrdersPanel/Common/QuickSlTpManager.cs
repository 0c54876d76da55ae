/*
 * Builds the quick stop-loss and take-profit context menu for an order or a position, at fixed
 * tick distances from a reference price. The result runs from stop-loss entries (farthest first)
 * to Remove SL, a separator, Remove TP, and then take-profit entries (nearest first). For a buy,
 * the SL prices rise toward the reference and the TP prices keep rising, so the list stays in
 * price order. Each entry's Tag is an SlTpHolder for clickHandler to read. The holder carries
 * either an absolute price or a tick offset, depending on how the connection's order type measures
 * SL/TP.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OrdersPanel.Common
{
    internal class QuickSlTpManager
    {
        /// <summary>
        /// Tick distances offered for both SL and TP; SL walks it backwards and TP forwards.
        /// </summary>
        private static readonly int[] ticksList = { 5, 10, 15, 20, 25, 50, 75, 100 };

        /// <summary>
        /// Overload for an order. A null order or a NaN reference price returns an empty list.
        /// </summary>
        public static List<NativeMenuItem> GetMenuItems(NativeMenuItemHandler clickHandler, NativeMenuItemHandler removeSlHandler, NativeMenuItemHandler removeTpHandler, TradingPlatform.BusinessLayer.IOrder parentOrder)
        {
            var items = new List<NativeMenuItem>();

            if (parentOrder == null)
                return items;

            double currentPrice = parentOrder.Price;
            // Orders with stop behavior use the trigger price as the reference; all others use the
            // order price.
            if (parentOrder.OrderType?.Behavior == OrderTypeBehavior.Stop)
                currentPrice = parentOrder.TriggerPrice;

            if (double.IsNaN(currentPrice))
                return items;

            Symbol symbol = parentOrder.Symbol;
            // A buy's stop lies below the reference (-1) and a sell's lies above (+1). TP uses the
            // opposite sign, set further down.
            int sign = parentOrder.Side == Side.Buy ? -1 : 1;

            // Prefers the "Stop" type when it supports SL/TP and falls back to "Tr.stop"; if
            // neither does, no SL entries are added.
            OrderType trStopOrderType = Core.Instance.GetOrderType("Stop", parentOrder.ConnectionId);
            if (trStopOrderType == null || !trStopOrderType.Usage.HasFlag(OrderTypeUsage.SLTP))
                trStopOrderType = Core.Instance.GetOrderType("Tr.stop", parentOrder.ConnectionId);
            if (trStopOrderType != null && trStopOrderType.Usage.HasFlag(OrderTypeUsage.SLTP))
            {
                for (int index = ticksList.Length - 1; index >= 0; index--)
                {
                    var ticks = ticksList[index];
                    double price = symbol.CalculatePrice(currentPrice, sign * ticks);
                    string text = $"SL {ticks} ticks {symbol.FormatPrice(price)}";
                    SlTpHolder holder = null;
                    // The displayed price is always absolute, but the holder stores the tick count
                    // as an offset for "Tr.stop" or for offset-measured stops, and the computed
                    // price otherwise.
                    if (trStopOrderType.Id == "Tr.stop" || trStopOrderType.SLTPPriceMeasurement == PriceMeasurement.Offset)
                    {
                        holder = SlTpHolder.CreateSL(ticks, PriceMeasurement.Offset);
                    }
                    else
                    {
                        holder = SlTpHolder.CreateSL(price);
                    }

                    items.Add(new NativeMenuItem { Text = text, Tag = holder, Action = clickHandler });
                }
            }

            if (removeSlHandler != null)
            {
                // Enabled only when the order already has a stop loss.
                items.Add(new NativeMenuItem { Text = loc._("Remove SL"), Enabled = parentOrder?.StopLoss != null, Action = removeSlHandler });
            }

            // Added even when no other entries were produced.
            items.Add(new NativeMenuSeparator());
            if (removeTpHandler != null)
            {
                items.Add(new NativeMenuItem { Text = loc._("Remove TP"), Enabled = parentOrder?.TakeProfit != null, Action = removeTpHandler });
            }

            sign = parentOrder.Side == Side.Buy ? 1 : -1;
            OrderType limitOrderType = Core.Instance.GetOrderType("Limit", parentOrder.ConnectionId);
            if (limitOrderType?.Usage.HasFlag(OrderTypeUsage.SLTP) == true)
            {
                for (int index = 0; index < ticksList.Length; index++)
                {
                    var ticks = ticksList[index];
                    double price = symbol.CalculatePrice(currentPrice, sign * ticks);
                    string text = $"TP {ticks} ticks {symbol.FormatPrice(price)}";
                    SlTpHolder holder = null;
                    // Only an absolute-measured Limit type stores the price; any other measurement
                    // stores the tick count as an offset.
                    if (limitOrderType.SLTPPriceMeasurement == PriceMeasurement.Absolute)
                    {
                        holder = SlTpHolder.CreateTP(price);
                    }
                    else
                    {
                        holder = SlTpHolder.CreateTP(ticks, PriceMeasurement.Offset);
                    }

                    items.Add(new NativeMenuItem { Text = text, Tag = holder, Action = clickHandler });
                }
            }

            return items;
        }

        /// <summary>
        /// Same layout as the order overload, but the reference is the position's current price,
        /// with no stop-trigger substitution.
        /// </summary>
        public static List<NativeMenuItem> GetMenuItems(NativeMenuItemHandler clickHandler, NativeMenuItemHandler removeSlHandler, NativeMenuItemHandler removeTpHandler, Position parentPosition)
        {
            var items = new List<NativeMenuItem>();

            if (parentPosition == null)
            {
                return items;
            }

            double currentPrice = parentPosition.CurrentPrice;

            if (double.IsNaN(currentPrice))
            {
                return items;
            }

            Symbol symbol = parentPosition.Symbol;
            // As in the order overload: -1 puts a buy's stops below the current price.
            int sign = parentPosition.Side == Side.Buy ? -1 : 1;

            OrderType trStopOrderType = Core.Instance.GetOrderType("Stop", parentPosition.ConnectionId);
            if (trStopOrderType == null || !trStopOrderType.Usage.HasFlag(OrderTypeUsage.SLTP))
                trStopOrderType = Core.Instance.GetOrderType("Tr.stop", parentPosition.ConnectionId);
            if (trStopOrderType != null && trStopOrderType.Usage.HasFlag(OrderTypeUsage.SLTP))
            {
                for (int index = ticksList.Length - 1; index >= 0; index--)
                {
                    var ticks = ticksList[index];
                    double price = symbol.CalculatePrice(currentPrice, sign * ticks);
                    string text = $"SL {ticks} ticks {symbol.FormatPrice(price)}";
                    SlTpHolder holder = null;
                    // Same rule as for orders: a trailing or offset-measured stop keeps ticks,
                    // otherwise an absolute price.
                    if (trStopOrderType.Id == "Tr.stop" || trStopOrderType.SLTPPriceMeasurement == PriceMeasurement.Offset)
                    {
                        holder = SlTpHolder.CreateSL(ticks, PriceMeasurement.Offset);
                    }
                    else
                    {
                        holder = SlTpHolder.CreateSL(price);
                    }

                    items.Add(new NativeMenuItem { Text = text, Tag = holder, Action = clickHandler });
                }
            }

            if (removeSlHandler != null)
            {
                items.Add(new NativeMenuItem { Text = loc._("Remove SL"), Enabled = parentPosition?.StopLoss != null, Action = removeSlHandler });
            }

            items.Add(new NativeMenuSeparator());
            if (removeTpHandler != null)
            {
                items.Add(new NativeMenuItem { Text = loc._("Remove TP"), Enabled = parentPosition?.TakeProfit != null, Action = removeTpHandler });
            }

            // The sign flips so that targets lie on the profitable side of the current price.
            sign = parentPosition.Side == Side.Buy ? 1 : -1;
            OrderType limitOrderType = Core.Instance.GetOrderType("Limit", parentPosition.ConnectionId);
            if (limitOrderType?.Usage.HasFlag(OrderTypeUsage.SLTP) == true)
            {
                for (int index = 0; index < ticksList.Length; index++)
                {
                    var ticks = ticksList[index];
                    double price = symbol.CalculatePrice(currentPrice, sign * ticks);
                    string text = $"TP {ticks} ticks {symbol.FormatPrice(price)}";
                    SlTpHolder holder = null;
                    // Absolute measurement stores the computed price; otherwise ticks are stored
                    // as an offset.
                    if (limitOrderType.SLTPPriceMeasurement == PriceMeasurement.Absolute)
                    {
                        holder = SlTpHolder.CreateTP(price);
                    }
                    else
                    {
                        holder = SlTpHolder.CreateTP(ticks, PriceMeasurement.Offset);
                    }

                    items.Add(new NativeMenuItem { Text = text, Tag = holder, Action = clickHandler });
                }
            }

            return items;
        }
    }
}

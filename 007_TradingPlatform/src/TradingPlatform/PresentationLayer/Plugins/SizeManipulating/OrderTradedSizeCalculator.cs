/*
 * Follows stop orders on the model's symbol to estimate how much of the level size at each order's
 * price is left. When an order is added, it records the ladder level size plus the order's
 * remaining quantity at that price. Every last trade at that price is then subtracted. Calculate
 * returns what remains, capped by the smallest level size seen so far plus the order quantity. Two
 * concurrent dictionaries index the same TrackedOrder objects by id and by price. Events are
 * subscribed in the constructor and unsubscribed in Dispose.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Shared;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace TradingPlatform.PresentationLayer.Plugins.SizeManipulating
{
	/// <summary>
	/// Size manipulation calculation based on own orders: the size of the level at the moment the order was placed, reduced by the size traded at the order price.
	/// The calculated value is capped by the current level size plus the order quantity.
	/// </summary>
	internal sealed class OrderTradedSizeCalculator : SizeManipulationCalculatorBase
	{
		#region auxiliary classes
		/// <summary>
		/// Represents an order that is in the process of being traded.
		/// </summary>
		private sealed class TrackedOrder
		{
			public string OrderId { get; init; }
			public double Price { get; init; }
			public double InitialSize { get; init; }
			public double TradedSize { get; set; }
			public double OrderQty { get; set; }
			public double CalculatedValue
			{
				get
				{
					// Example: level 400 plus order 100 gives InitialSize 500; trades of 150 leave
					// 350; if MaxValue is 300, the result is 300.
					return Math.Min(InitialSize - TradedSize, MaxValue);
				}
			}
			/// <summary>
			/// Starts at double.MaxValue so the first Calculate sets the real cap; after that it
			/// can only shrink.
			/// </summary>
			public double MaxValue
			{
				get; set;
			} = double.MaxValue;
		}
		#endregion

		#region fields
		private readonly ConcurrentDictionary<string, TrackedOrder> ordersById;
		/// <summary>
		/// Holds the same objects as ordersById, grouped so OnNewLast can reach every order at a
		/// trade price.
		/// </summary>
		private readonly ConcurrentDictionary<double, List<TrackedOrder>> ordersByPrice;
		#endregion

		public override void Dispose()
		{
			Model.Symbol.NewLast -= OnNewLast;
			Core.Instance.OrderAdded -= OnOrderAdded;
			Core.Instance.OrderRemoved -= OnOrderRemoved;
			ordersById.Clear();
			ordersByPrice.Clear();
			base.Dispose();
		}

		public OrderTradedSizeCalculator(Level2ModelBase model) : base(model)
		{
			ordersById = new ConcurrentDictionary<string, TrackedOrder>();
			ordersByPrice = new ConcurrentDictionary<double, List<TrackedOrder>>();
			Model.Symbol.NewLast += OnNewLast;
			Core.Instance.OrderAdded += OnOrderAdded;
			Core.Instance.OrderRemoved += OnOrderRemoved;
		}

		public override double Calculate(ManipulationItem item)
		{
			// Only orders recorded by OnOrderAdded yield a value; item.Id must equal the order id.
			if (!ordersById.TryGetValue(item.Id, out var order))
				return double.NaN;

			ScalperDataItemBase scalperDataItemBase = null;

			for (int i = 0; i < Model.Items.Count; ++i)
			{
				scalperDataItemBase = Model.Items[i];
				if (item.ValidPrice == scalperDataItemBase.Price)
					break;
			}

			if (scalperDataItemBase == null || scalperDataItemBase.Price != item.ValidPrice)
				return double.NaN;

			// Taking the minimum keeps the lowest cap ever seen, even after the level grows again.
			order.MaxValue = Math.Min(order.MaxValue, scalperDataItemBase.Size + order.OrderQty);

			return order.CalculatedValue;
		}

		#region events
		private void OnNewLast(Symbol symbol, Last last)
		{
			if (!ordersByPrice.TryGetValue(last.Price, out var orders))
				return;

			// Each order at the price receives the full trade size, however many orders share that
			// price.
			foreach (var order in orders)
				order.TradedSize += last.Size;
		}

		// only for stop orders
		private void OnOrderAdded(Order order)
		{
			if (order.OrderType.Behavior != OrderTypeBehavior.Stop)
				return;

			if (!Model.Symbol.IsSameAs(order.Symbol))
				return;

			// A new entry is made when the order is unknown, its price moved, or its remaining
			// quantity grew. Otherwise the existing history is kept.
			if (!ordersById.TryGetValue(order.Id, out var trackedOrder) || order.Price != trackedOrder.Price || order.RemainingQuantity > trackedOrder.OrderQty)
			{
				ScalperDataItemBase foundScalperLadderLevel = null;
				var i = 0;

				for (; i < Model.Items.Count; ++i)
				{
					foundScalperLadderLevel = Model.Items[i];
					if (order.Price == foundScalperLadderLevel.Price)
						break;
				}

				// If no ladder level matches the order price, the order is not tracked.
				if (foundScalperLadderLevel == null || foundScalperLadderLevel.Price != order.Price)
					return;

				// The order's own remaining quantity is part of InitialSize, so the estimate
				// includes the order itself.
				trackedOrder = new TrackedOrder
				{
					OrderId = order.Id,
					Price = order.Price,
					InitialSize = foundScalperLadderLevel.Size + order.RemainingQuantity
				};

				if (!ordersByPrice.TryGetValue(trackedOrder.Price, out var orders))
				{
					orders = new List<TrackedOrder>();
					ordersByPrice[trackedOrder.Price] = orders;
				}

				orders.Add(trackedOrder);
				ordersById[order.Id] = trackedOrder;
			}

			// Runs for new and existing entries alike, so a partial fill only lowers OrderQty and,
			// through it, later caps.
			trackedOrder.OrderQty = order.RemainingQuantity;
		}

		private void OnOrderRemoved(Order order)
		{
			if (order.OrderType.Behavior != OrderTypeBehavior.Stop)
				return;

			if (!Model.Symbol.IsSameAs(order.Symbol))
				return;

			if (!ordersById.TryRemove(order.Id, out var trackedOrder))
				return;
			if (!ordersByPrice.TryGetValue(trackedOrder.Price, out var orders)) return;

			orders.Remove(trackedOrder);
			// The price key is removed only once its last tracked order is gone.
			if (orders.Any())
				return;

			ordersByPrice.TryRemove(trackedOrder.Price, out _);
		}

		#endregion
	}
}

/*
 * Translates the platform's order placement and modification parameters into the QUAREVIA order
 * messages and attaches realized profit and loss to cached trade messages. CreateOrderRequest is
 * the entry point for placing orders: it produces either a plain NewOrder or a bracket
 * CompoundOrder whose protective legs sit in OCO groups, and it builds every order, main or leg,
 * through CreateOrderForOrderRequest. That helper maps order type, duration, side, prices and
 * comment, then hands algorithmic, iceberg and activation or suspension settings to
 * SetAdditionalParamertsToRequest. The request id counter and the last quote cache are instance
 * state shared with the rest of the vendor.
 */
namespace QUAREVIAVendor
{
	using System;
	using System.Collections.Concurrent;
	using System.Collections.Generic;
	using System.Linq;
	using System.Threading;
	using Metadata2;
	using TradingPlatform.BusinessLayer;
	using Order = Order2.Order;
	using Order2;
	using TradeRouting2;
	using SettingItemDouble = TradingPlatform.BusinessLayer.SettingItemDouble;
	using Vendor = TradingPlatform.BusinessLayer.Integration.Vendor;
	using MessageTrade = TradingPlatform.BusinessLayer.Integration.MessageTrade;
	using PlaceOrderRequestParameters = TradingPlatform.BusinessLayer.PlaceOrderRequestParameters;
	using Quote = TradingPlatform.BusinessLayer.Quote;
	using Core = TradingPlatform.BusinessLayer.Core;

	public sealed partial class QUAREVIAVendor : Vendor
	{
		private OrderRequest CreateOrderRequest(PlaceOrderRequestParameters parameters, ContractMetadata contractMetadata)
		{
			Order mainOrder = CreateOrderForOrderRequest(parameters, contractMetadata);
			// Interlocked.Increment keeps request ids unique when several threads place orders at
			// once; the incremented int is then reinterpreted as uint.
			OrderRequest orderRequest = new OrderRequest { RequestId = (uint)Interlocked.Increment(ref this.requestId) };

			// With no take profit and no stop loss items, the request falls through to a plain
			// NewOrder carrying only the main order.
			if (parameters.TakeProfitItems.Any() || parameters.StopLossItems.Any())
			{
				// At most one take profit and one stop loss builds a single bracket from
				// parameters.TakeProfit and parameters.StopLoss. Two or more of either builds a
				// bracket list with one OCO group per index.
				if (parameters.TakeProfitItems.Count < 2 && parameters.StopLossItems.Count < 2)
				{
					// bracket
					CompoundOrder compoundOrder = new CompoundOrder
					{
						ClCompoundId = Guid.NewGuid().ToString(),
						type = 1 //C_BRACKET
					};

					// The main order is always the first entry of the bracket, ahead of its
					// protective legs.
					compoundOrder.CompoundOrderEntries.Add(new CompoundOrderEntry { Order = mainOrder });
					List<CompoundOrderEntry> bracketOrders = new List<CompoundOrderEntry>();

					if (parameters.TakeProfit != null)
					{
						// The take profit Price is cast to int and stored as the profit tick
						// offset on the bracket.
						compoundOrder.ProfitTickOffset = (int)parameters.TakeProfit.Price;
						// Each leg copies the main parameters, takes the opposite side and gets an
						// empty AdditionalParameters list so the main order's algorithmic settings
						// are not applied to it.
						bracketOrders.Add(
							new CompoundOrderEntry
							{
								Order = CreateOrderForOrderRequest(
									new PlaceOrderRequestParameters(parameters)
									{
										Side = parameters.Side == TradingPlatform.BusinessLayer.Side.Sell ? TradingPlatform.BusinessLayer.Side.Buy : TradingPlatform.BusinessLayer.Side.Sell,
										OrderTypeId = "Limit",
										Price = 3200,
										TriggerPrice = double.NaN,
										AdditionalParameters = new List<TradingPlatform.BusinessLayer.SettingItem>()
									},
									contractMetadata)
							});
					}

					if (parameters.StopLoss != null)
					{
						// The stop loss Price is cast to int and stored as the loss tick offset on
						// the bracket.
						compoundOrder.LossTickOffset = (int)parameters.StopLoss.Price;
						bracketOrders.Add(
							new CompoundOrderEntry
							{
								Order = CreateOrderForOrderRequest(
									new PlaceOrderRequestParameters(parameters)
									{
										Side = parameters.Side == TradingPlatform.BusinessLayer.Side.Sell ? TradingPlatform.BusinessLayer.Side.Buy : TradingPlatform.BusinessLayer.Side.Sell,
										OrderTypeId = "Stop",
										Price = double.NaN,
										TriggerPrice = 3200,
										AdditionalParameters = new List<TradingPlatform.BusinessLayer.SettingItem>()
									},
									contractMetadata)
							});
					}

					// Two legs means both TakeProfit and StopLoss are set. They are wrapped in an
					// OCO group, which is why dereferencing both here is valid. A single leg is
					// attached to the bracket directly.
					if (bracketOrders.Count > 1)
					{
						CompoundOrder ocoCompoundOrder = new CompoundOrder
						{
							ClCompoundId = Guid.NewGuid().ToString(),
							type = 2, //  OCO compound
							ProfitTickOffset = (int)parameters.TakeProfit.Price,
							LossTickOffset = (int)parameters.StopLoss.Price
						};

						ocoCompoundOrder.CompoundOrderEntries.AddRange(bracketOrders);

						compoundOrder.CompoundOrderEntries.Add(
							new CompoundOrderEntry
							{
								CompoundOrder = ocoCompoundOrder
							});
					}
					else
					{
						compoundOrder.CompoundOrderEntries.AddRange(bracketOrders);
					}

					orderRequest.NewCompoundOrder = new NewCompoundOrder
					{
						CompoundOrder = compoundOrder
					};
				}
				else
				{
					// bracket list
					CompoundOrder compoundOrder = new CompoundOrder
					{
						ClCompoundId = Guid.NewGuid().ToString(),
						type = 1 //C_BRACKET
					};

					compoundOrder.CompoundOrderEntries.Add(new CompoundOrderEntry { Order = mainOrder });
					List<CompoundOrderEntry> bracketOrders = new List<CompoundOrderEntry>();
					// The reference price that the tick offsets are measured from depends on the
					// main order type. Only these four types are accepted for a bracket list.
					double price;
					switch (parameters.OrderTypeId)
					{
						case "Limit":
						case "StopLimit":
							price = parameters.Price;
							break;

						case "Stop":
							price = parameters.TriggerPrice;
							break;

						case "Market":
							// Market orders have no price of their own, so the cached last quote
							// is used: the ask for a buy and the bid for a sell. With no cached
							// quote the request fails before any leg is built.
							if (this.lastQuotesForSymbol.TryGetValue(contractMetadata.ContractId, out Quote quote))
							{
								price = parameters.Side == TradingPlatform.BusinessLayer.Side.Buy ? quote.Ask : quote.Bid;
							}
							else
							{
								throw new Exception("Quote is not available for " + contractMetadata.Title);
							}

							break;

						default:
							throw new Exception("Unsupported order type");
					}

					// Runs once per index up to the longer list, so when the lists differ in
					// length the later groups hold only the remaining side's leg.
					for (int i = 0; i < Math.Max(parameters.TakeProfitItems.Count, parameters.StopLossItems.Count); i++)
					{
						CompoundOrder ocoCompoundOrder = new CompoundOrder
						{
							ClCompoundId = Guid.NewGuid().ToString(),
							type = 2 //  OCO compound
						};

						// Null items are skipped, which can leave a group with one leg or none.
						if (i < parameters.TakeProfitItems.Count)
						{
							var x = parameters.TakeProfitItems[i];
							if (x != null)
							{
								ocoCompoundOrder.CompoundOrderEntries.Add(
									new CompoundOrderEntry
									{
										Order = CreateOrderForOrderRequest(
											new PlaceOrderRequestParameters(parameters)
											{
												Side = parameters.Side == TradingPlatform.BusinessLayer.Side.Sell ? TradingPlatform.BusinessLayer.Side.Buy : TradingPlatform.BusinessLayer.Side.Sell,
												OrderTypeId = "Limit",
												Price = parameters.Side == TradingPlatform.BusinessLayer.Side.Buy ? price + x.Price * contractMetadata.TickSize : price - x.Price * contractMetadata.TickSize,
												TriggerPrice = double.NaN,
												Quantity = double.IsNaN(x.Quantity) ? parameters.Quantity : x.Quantity,
												Comment = parameters.Comment,
												AdditionalParameters = new List<TradingPlatform.BusinessLayer.SettingItem>()
											},
											contractMetadata)
									});
							}
						}

						if (i < parameters.StopLossItems.Count)
						{
							var x = parameters.StopLossItems[i];
							if (x != null)
							{
								ocoCompoundOrder.CompoundOrderEntries.Add(
									new CompoundOrderEntry
									{
										Order = CreateOrderForOrderRequest(
											new PlaceOrderRequestParameters(parameters)
											{
												Side = parameters.Side == TradingPlatform.BusinessLayer.Side.Sell ? TradingPlatform.BusinessLayer.Side.Buy : TradingPlatform.BusinessLayer.Side.Sell,
												OrderTypeId = "Stop",
												Price = double.NaN,
												TriggerPrice = parameters.Side == TradingPlatform.BusinessLayer.Side.Buy ? price - x.Price * contractMetadata.TickSize : price + x.Price * contractMetadata.TickSize,
												Quantity = double.IsNaN(x.Quantity) ? parameters.Quantity : x.Quantity,
												Comment = parameters.Comment,
												AdditionalParameters = new List<TradingPlatform.BusinessLayer.SettingItem>()
											},
											contractMetadata)
									});
							}
						}

						bracketOrders.Add(new CompoundOrderEntry { CompoundOrder = ocoCompoundOrder });
					}

					// Multiple groups are added as nested OCO entries. A single group is either
					// kept as an OCO when it has two legs or flattened into the bracket when it
					// has one.
					if (bracketOrders.Count > 1)
					{
						compoundOrder.CompoundOrderEntries.AddRange(bracketOrders);
					}
					else if (bracketOrders[0].CompoundOrder.CompoundOrderEntries.Count > 1)
					{
						compoundOrder.CompoundOrderEntries.Add(bracketOrders[0]);
					}
					else
					{
						compoundOrder.CompoundOrderEntries.AddRange(bracketOrders[0].CompoundOrder.CompoundOrderEntries);
					}

					orderRequest.NewCompoundOrder = new NewCompoundOrder
					{
						CompoundOrder = compoundOrder
					};
				}
			}
			else
			{
				orderRequest.NewOrder = new NewOrder
				{
					Order = mainOrder
				};
			}

			return orderRequest;
		}

		/// <summary>
		/// Credits each purchase and sales group's realized P/L to the cached trade message whose
		/// time matches the later of the group's first two matched trade timestamps. Groups with
		/// fewer than two matched trades are skipped.
		/// </summary>
		private static void TradeMessagesAddPnl(PositionStatus positionStatus, IEnumerable<MessageTrade> cachedTradesMessages, ContractMetadata contractMetadata)
		{
			foreach (var group in positionStatus.PurchaseAndSalesGroups)
			{
				try
				{
					if (@group.MatchedTrades.Count > 1)
					{
						// The fallback chain selects the later non-null timestamp of the first two
						// trades. If both are null, tradeTime stays null and no message matches.
						DateTime? tradeTime = @group.MatchedTrades[0].TradeUtcTimestamp ?? @group.MatchedTrades[1].TradeUtcTimestamp;
						if (tradeTime.HasValue)
						{
							tradeTime = @group.MatchedTrades[1].TradeUtcTimestamp;
							if (tradeTime.HasValue)
							{
								tradeTime = (@group.MatchedTrades[0].TradeUtcTimestamp > @group.MatchedTrades[1].TradeUtcTimestamp) ? @group.MatchedTrades[0].TradeUtcTimestamp : @group.MatchedTrades[1].TradeUtcTimestamp;
							}
							else
							{
								tradeTime = @group.MatchedTrades[0].TradeUtcTimestamp;
							}
						}

						var message = cachedTradesMessages.FirstOrDefault(t => t.DateTime == tradeTime);

						if (message != null)
						{
							// Several groups can close against the same trade, so later groups add
							// to the existing GrossPnl instead of replacing it.
							if (message.GrossPnl == null)
							{
								message.GrossPnl = new TradingPlatform.BusinessLayer.PnLItem { Value = @group.RealizedProfitLoss, AssetID = contractMetadata.Currency };
							}
							else
							{
								message.GrossPnl.Value += @group.RealizedProfitLoss;
							}
						}
					}
				}
				catch (Exception ex)
				{
					Core.Instance.Loggers.Log(ex);
				}
			}
		}

		private static Order CreateOrderForOrderRequest(PlaceOrderRequestParameters parameters, ContractMetadata contractMetadata)
		{
			// int.Parse throws if the account id is not numeric. The fresh Guid gives every order,
			// legs included, its own client id.
			Order order = new Order
			{
				ClOrderId = Guid.NewGuid().ToString(),
				AccountId = int.Parse(parameters.Account.Id),
				ContractId = contractMetadata.ContractId,
				order_type = GetOrderType(parameters.OrderTypeId),
				duration = GetDuration(parameters.TimeInForce),
				side = parameters.Side == TradingPlatform.BusinessLayer.Side.Buy ? (uint)Order.Side.SideBuy : (uint)Order.Side.SideSell,
				Qty = parameters.Quantity.ToQUAREVIADecimal(),
				WhenUtcTimestamp = Core.Instance.TimeUtils.DateTimeUtcNow
			};

			if (!string.IsNullOrEmpty(parameters.Comment))
			{
				order.UserAttributes.Add(
					new UserAttribute
					{
						Name = COMMENT_USER_ATTRIBUTE,
						Value = parameters.Comment.Replace(",", COMMA_REPLACE_CODE).Replace("\"", QUOTES_REPLACE_CODE)
					});
			}

			if (parameters.TimeInForce == TradingPlatform.BusinessLayer.TimeInForce.GTD || parameters.TimeInForce == TradingPlatform.BusinessLayer.TimeInForce.GTT)
			{
				// An unset (default) expiration leaves GoodThruUtcTimestamp untouched even for GTD
				// or GTT.
				if (parameters.ExpirationTime != default(DateTime))
				{
					order.GoodThruUtcTimestamp = parameters.ExpirationTime;
				}
			}

			if (!double.IsNaN(parameters.Price))
			{
				// Prices are divided by the price scale in decimal to avoid binary rounding, then
				// truncated to long. For example, 4500.25 with a scale of 0.25 gives 18001. NaN
				// means the order has no limit price.
				order.ScaledLimitPrice = (long)((decimal)parameters.Price / (decimal)contractMetadata.CorrectPriceScale);
			}

			if (!double.IsNaN(parameters.TriggerPrice))
			{
				// The trigger price is scaled the same way. NaN means there is no stop price.
				order.ScaledStopPrice = (long)((decimal)parameters.TriggerPrice / (decimal)contractMetadata.CorrectPriceScale);
			}

			SetAdditionalParamertsToRequest(order, contractMetadata.CorrectPriceScale, parameters);
			return order;
		}

		/// <summary>
		/// Reads the algorithmic selector and the time settings by their display path. A setting
		/// that is missing or of another type is silently ignored.
		/// </summary>
		private static void SetAdditionalParamertsToRequest(Order order, double correctPriceScale, PlaceOrderRequestParameters parameters)
		{
			IList<TradingPlatform.BusinessLayer.SettingItem> additionalParameters = parameters.AdditionalParameters;
			int executionInstructions = 0;
			if (additionalParameters.GetItemByPath("Algorithmic") is TradingPlatform.BusinessLayer.SettingItemSelectorLocalized algorithmic)
			{
				executionInstructions = (int)((TradingPlatform.BusinessLayer.SelectItem)algorithmic.Value).Value;
				if (executionInstructions != 0)
				{
					// An execution instruction is sent only for a nonzero selection.
					order.ExecInstructions = new[] { Convert.ToUInt32(executionInstructions) };
				}
			}

			if (executionInstructions == 4) // trailing_stop
			{
				if (order.order_type == 2) // limit
				{
					// A trailing peg is only read for limit orders.
					if (additionalParameters.GetItemByPath("Trailing peg") is TradingPlatform.BusinessLayer.SettingItemSelectorLocalized trailingPeg)
					{
						order.trailing_peg = Convert.ToUInt32(((TradingPlatform.BusinessLayer.SelectItem)trailingPeg.Value).Value);
					}
				}

				if (!double.IsNaN(parameters.TrailOffset) && !double.IsNaN(correctPriceScale) && correctPriceScale > 0)
				{
					// The trail offset arrives in ticks and is converted to price, then to scaled
					// units. For example, 4 ticks with tick size 0.25 and scale 0.25 gives 4.
					order.ScaledTrailOffset = (int)(parameters.TrailOffset * parameters.Symbol.TickSize / correctPriceScale);
				}
			}
			else if (executionInstructions == 2) // iceberg
			{
				if (additionalParameters.GetItemByPath("Visible qty") is SettingItemDouble visibleQty)
				{
					order.VisibleQty = ((double)visibleQty.Value).ToQUAREVIADecimal();
				}

				if (additionalParameters.GetItemByPath("Minimal visible qty") is SettingItemDouble minVisibleQty)
				{
					order.MinVisibleQty = ((double)minVisibleQty.Value).ToQUAREVIADecimal();
				}
			}

			if (additionalParameters.GetItemByPath("Activation time enable") is TradingPlatform.BusinessLayer.SettingItemBoolean activationTimeEnabled && (bool)activationTimeEnabled.Value)
			{
				if (additionalParameters.GetItemByPath("Activation time") is TradingPlatform.BusinessLayer.SettingItemDateTime activationTime)
				{
					DateTime time = (DateTime)activationTime.Value;
					// Only the time of day is kept, placed on DateTime.MinValue. For example,
					// 14:30 on any date becomes 0001-01-01 14:30.
					order.ActivationUtcTimestamp = DateTime.MinValue + time.TimeOfDay;
				}
			}

			if (additionalParameters.GetItemByPath("Suspension time enable") is TradingPlatform.BusinessLayer.SettingItemBoolean suspensionTimeEnabled && (bool)suspensionTimeEnabled.Value)
			{
				if (additionalParameters.GetItemByPath("Suspension time") is TradingPlatform.BusinessLayer.SettingItemDateTime suspensionTime)
				{
					DateTime time = (DateTime)suspensionTime.Value;
					order.SuspensionUtcTimestamp = DateTime.MinValue + time.TimeOfDay;
				}
			}
		}

		/// <summary>
		/// Same mapping for modifications, but without trailing settings or execution instructions.
		/// </summary>
		private static void SetAdditionalParamertsToRequest(ModifyOrder order, IList<TradingPlatform.BusinessLayer.SettingItem> additionalParameters)
		{
			int algorithmicType = 0;

			if (additionalParameters.GetItemByPath("Algorithmic") is TradingPlatform.BusinessLayer.SettingItemSelectorLocalized algorithmic)
			{
				algorithmicType = (int)((TradingPlatform.BusinessLayer.SelectItem)algorithmic.Value).Value;
			}

			if (algorithmicType == 2) // iceberg
			{
				if (additionalParameters.GetItemByPath("Visible qty") is SettingItemDouble visibleQty)
				{
					order.VisibleQty = ((double)visibleQty.Value).ToQUAREVIADecimal();
				}

				if (additionalParameters.GetItemByPath("Minimal visible qty") is SettingItemDouble minVisibleQty)
				{
					order.MinVisibleQty = ((double)minVisibleQty.Value).ToQUAREVIADecimal();
				}
			}

			if (additionalParameters.GetItemByPath("Activation time enable") is TradingPlatform.BusinessLayer.SettingItemBoolean activationTimeEnabled && (bool)activationTimeEnabled.Value)
			{
				if (additionalParameters.GetItemByPath("Activation time") is TradingPlatform.BusinessLayer.SettingItemDateTime activationTime)
				{
					DateTime time = (DateTime)activationTime.Value;
					order.ActivationUtcTimestamp = DateTime.MinValue + time.TimeOfDay;
				}
			}
			else
			{
				// When activation is disabled, the modification explicitly asks to clear any
				// activation time already on the order.
				order.RemoveActivationTime = true;
			}

			if (additionalParameters.GetItemByPath("Suspension time enable") is TradingPlatform.BusinessLayer.SettingItemBoolean suspensionTimeEnabled && (bool)suspensionTimeEnabled.Value)
			{
				if (additionalParameters.GetItemByPath("Suspension time") is TradingPlatform.BusinessLayer.SettingItemDateTime suspensionTime)
				{
					DateTime time = (DateTime)suspensionTime.Value;
					order.SuspensionUtcTimestamp = DateTime.MinValue + time.TimeOfDay;
				}
			}
			else
			{
				// Likewise, disabling suspension clears any existing suspension time.
				order.RemoveSuspensionUtcTime = true;
			}
		}

		private static uint GetOrderType(string orderTypeId)
		{
			// Unrecognized type ids map to 0 instead of throwing.
			return orderTypeId switch
			{
				"Market" => ((uint)Order.OrderType.OrderTypeMkt),
				"Limit" => ((uint)Order.OrderType.OrderTypeLmt),
				"Stop" => ((uint)Order.OrderType.OrderTypeStp),
				"StopLimit" => ((uint)Order.OrderType.OrderTypeStl),
				_ => 0,
			};
		}

		private static string GetOrderType(uint orderType)
		{
			// The reverse mapping returns null for any value outside the four known types.
			return ((Order.OrderType)orderType) switch
			{
				Order.OrderType.OrderTypeMkt => "Market",
				Order.OrderType.OrderTypeLmt => "Limit",
				Order.OrderType.OrderTypeStp => "Stop",
				Order.OrderType.OrderTypeStl => "StopLimit",
				_ => null,
			};
		}

		private static uint GetDuration(TradingPlatform.BusinessLayer.TimeInForce timeInForce)
		{
			// IOC maps to the FAK duration and MOC to ATC. Any other time in force maps to 0.
			return timeInForce switch
			{
				TradingPlatform.BusinessLayer.TimeInForce.Day => ((uint)Order.Duration.DurationDay),
				TradingPlatform.BusinessLayer.TimeInForce.FOK => ((uint)Order.Duration.DurationFok),
				TradingPlatform.BusinessLayer.TimeInForce.GTC => ((uint)Order.Duration.DurationGtc),
				TradingPlatform.BusinessLayer.TimeInForce.GTD => ((uint)Order.Duration.DurationGtd),
				TradingPlatform.BusinessLayer.TimeInForce.GTT => ((uint)Order.Duration.DurationGtt),
				TradingPlatform.BusinessLayer.TimeInForce.IOC => ((uint)Order.Duration.DurationFak),
				TradingPlatform.BusinessLayer.TimeInForce.MOC => ((uint)Order.Duration.DurationAtc),
				_ => 0,
			};
		}
	}
}

/*
 * Presents several vendor instances, passed to the constructor, as one vendor. List queries
 * (rules, accounts, balances, orders, positions, history) ask each vendor in turn, in the order of
 * the inherited collection 낻냭, and concatenate the results. Symbol-scoped calls ask base.낿 for the
 * vendor matching the symbol id and forward to it; when none matches, they return an error result
 * or defer to the base class. The settings object supplies the derivative account name and decides
 * whether trade and order history are loaded at all.
 */
using System.Collections.Generic;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace 낣
{
	internal class AggregateVendor : 낰.낰넇, 낰.낰냨
	{
		private readonly 낰.낰낫 settings;

		public AggregateVendor(낰.낰낫 settings, params 낣냋[] vendors)
			: base(vendors)
		{
			this.settings = settings;
		}

		public override IList<MessageRule> GetRules(CancellationToken token)
		{
			// Five fixed rules come first, followed by every rule reported by each wrapped vendor.
			List<MessageRule> list = new List<MessageRule>
			{
				new MessageRule
				{
					Name = a.az.냺(),
					Value = true
				},
				new MessageRule
				{
					Name = a.az.낭냡(),
					Value = false
				},
				new MessageRule
				{
					Name = a.az.낭낙(),
					Value = false
				},
				new MessageRule
				{
					Name = a.az.낭낗(),
					Value = false
				},
				new MessageRule
				{
					Name = a.az.낭냕(),
					Value = true
				}
			};
			foreach (낣냋 item in 낻냭)
			{
				list.AddRange(item.GetRules(token));
			}
			return list;
		}

		public override IList<MessageAccount> GetAccounts(CancellationToken token)
		{
			List<MessageAccount> list = new List<MessageAccount>();
			foreach (낣냋 item in 낻냭)
			{
				list.AddRange(item.GetAccounts(token));
			}
			// list2 refers to the same list, so the extra account appears in the returned result.
			List<MessageAccount> list2 = list;
			// One crypto account with multi-position netting is always appended after all vendor
			// accounts. Its name comes from settings.
			MessageCryptoAccount item2 = new MessageCryptoAccount
			{
				AccountId = a.az.냉(),
				AccountName = settings.DerivativeAccountName,
				NettingType = NettingType.MultiPosition
			};
			list2.Add(item2);
			return list;
		}

		public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
		{
			List<MessageCryptoAssetBalances> list = new List<MessageCryptoAssetBalances>();
			foreach (낣냋 item in 낻냭)
			{
				list.AddRange(item.GetCryptoAssetBalances(token));
			}
			return list;
		}

		public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
		{
			List<MessageOpenOrder> list = new List<MessageOpenOrder>();
			foreach (낣냋 item in 낻냭)
			{
				list.AddRange(item.GetPendingOrders(token));
			}
			return list;
		}

		public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
		{
			List<MessageOpenPosition> list = new List<MessageOpenPosition>();
			foreach (낣냋 item in 낻냭)
			{
				list.AddRange(item.GetPositions(token));
			}
			return list;
		}

		public override PnL CalculatePnL(PnLRequestParameters parameters)
		{
			if (base.낿(parameters.Symbol.Id, out 낣냋 t))
			{
				return t.CalculatePnL(parameters);
			}
			// With no matching vendor, PnL comes from the base implementation rather than an
			// error.
			return base.CalculatePnL(parameters);
		}

		public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
		{
			if (base.낿(parameters.SymbolId, out 낣냋 t))
			{
				return t.PlaceOrder(parameters);
			}
			// Unroutable requests fail with the request id and the offending symbol id appended to
			// the message.
			return TradingOperationResult.CreateError(parameters.RequestId, a.az.낭냀() + parameters.SymbolId);
		}

		public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
		{
			if (base.낿(parameters.SymbolId, out 낣냋 t))
			{
				return t.ModifyOrder(parameters);
			}
			return TradingOperationResult.CreateError(parameters.RequestId, a.az.낭냞() + parameters.SymbolId);
		}

		public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
		{
			if (base.낿(parameters.Order.Symbol.Id, out 낣냋 t))
			{
				return t.CancelOrder(parameters);
			}
			return TradingOperationResult.CreateError(parameters.RequestId, a.az.낒낪() + parameters.Order.Symbol.Id);
		}

		public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
		{
			if (base.낿(parameters.Position.Symbol.Id, out 낣냋 t))
			{
				return t.ClosePosition(parameters);
			}
			return TradingOperationResult.CreateError(parameters.RequestId, a.az.낭냼() + parameters.Position.Symbol.Id);
		}

		public override TradesHistoryMetadata GetTradesMetadata()
		{
			return new TradesHistoryMetadata
			{
				AllowLocalStorage = true
			};
		}

		public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
		{
			List<MessageTrade> list = new List<MessageTrade>();
			if (!settings.LoadUserTradesHistory)
			{
				return list;
			}
			// Each vendor gets an equal integer share of the range 0–100, passed as bounds to 낒.
			// With 3 vendors, num is 33, giving 0–33, 33–66 and 66–99. With zero vendors the loop
			// body never runs, so the division is never reached.
			for (int i = 0; i < 낻냭.Count; i++)
			{
				int num = 100 / 낻냭.Count;
				list.AddRange(낻냭[i].낒(parameters, i * num, i * num + num));
			}
			return list;
		}

		public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
		{
			List<MessageOrderHistory> list = new List<MessageOrderHistory>();
			if (!settings.LoadUserOrdersHistory)
			{
				return list;
			}
			// Uses the same equal 0–100 split as GetTrades, applied here to order history.
			for (int i = 0; i < 낻냭.Count; i++)
			{
				int num = 100 / 낻냭.Count;
				list.AddRange(낻냭[i].낒(parameters, i * num, i * num + num));
			}
			return list;
		}

		public bool 낿(string symbolId, out 낣낙 result)
		{
			// result is set to null first because short-circuiting skips vendor.낿 when no vendor
			// matches. That leaves the out value null on failure.
			result = null;
			return base.낿(symbolId, out 낣냋 vendor) && vendor.낿(symbolId, out result);
		}

		private IBalanceCalculator GetBalanceCalculator(Symbol symbol, Account account)
		{
			if (base.낿(symbol.Id, out 낣냋 vendor))
			{
				return vendor.낿(symbol, account);
			}
			// Returns null when no vendor matches the symbol.
			return null;
		}
	}
}

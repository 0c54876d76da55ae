/*
 * Keeps one portfolio item per symbol for the context account and feeds it that account's
 * positions and order history. Populate seeds items from the connection's current positions only
 * when asked. Update forwards order history entries of the same account. GetPortfolioItem returns
 * the item for a symbol, creating an empty one on first request. Symbols are normalised to their
 * trading symbol before lookup, so all three paths reach the same item.
 */
namespace LocalCopyTradingPanel.BusinessLayer.Portfolio
{
	using System;
	using System.Collections.Generic;
	using System.Linq;
	using Misc;
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.BusinessLayer.Integration;

	internal class AccountPortfolio : IDisposable
	{
		private readonly ICopyTradingContext context;

		/// <summary>
		/// Keyed by the normalised trading symbol. The locker guards only this dictionary:
		/// ProcessOrder runs on the returned item outside the lock.
		/// </summary>
		private readonly Dictionary<Symbol, AccountPortfolioItem> items;

		private readonly object locker;

		public AccountPortfolio(ICopyTradingContext context)
		{
			this.context = context;
			this.items = new Dictionary<Symbol, AccountPortfolioItem>();

			this.locker = new object();
		}

		public void Populate(bool includeExistingPositions)
		{
			if (!includeExistingPositions)
			{
				return;
			}

			this.FillPositions();
		}

		public void Update(OrderHistory orderHistory)
		{
			if (!this.IsRelatedTradingObject(orderHistory))
			{
				return;
			}

			// Entries for other accounts are dropped before any item is created, so they never add
			// empty items.
			this.GetOrCreateItem(orderHistory.Symbol)?.ProcessOrder(orderHistory);
		}

		public void Clear()
		{
			lock (this.locker)
			{
				this.items.Clear();
			}
		}

		public void Dispose() => this.Clear();

		public AccountPortfolioItem GetPortfolioItem(Symbol symbol) => this.GetOrCreateItem(symbol);

		private void FillPositions()
		{
			if (this.context?.Connection?.BusinessObjects == null)
			{
				return;
			}

			foreach (var position in this.context.Connection.BusinessObjects.Positions
				.Where(p => object.Equals(p.Account, this.context.Account))
				.Select(p => new PositionDecorator(p)))
			{
				this.GetOrCreateItem(position.Symbol).ProcessOrder(position);
			}
		}

		private AccountPortfolioItem GetOrCreateItem(Symbol symbol)
		{
			// When GetTradingSymbol returns a symbol it becomes the key; otherwise the symbol
			// given is used as is.
			if (symbol.GetTradingSymbol() is Symbol tradingSymbol)
			{
				symbol = tradingSymbol;
			}
			lock (this.locker)
			{
				if (this.items.TryGetValue(symbol, out var item))
				{
					return item;
				}

				this.items.Add(symbol, item = new AccountPortfolioItem(this.context));

				return item;
			}
		}

		private bool IsRelatedTradingObject(ITradingObject tradingObject)
		{
			return object.Equals(tradingObject.Account, this.context.Account);
		}
	}
}

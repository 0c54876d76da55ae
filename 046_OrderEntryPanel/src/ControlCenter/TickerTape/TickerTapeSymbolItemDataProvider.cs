/*
 * Keeps one symbol subscribed to its live price events and day bars while a ticker tape item
 * exists. The constructor subscribes the symbol and also listens to connection state changes. When
 * the symbol's own connection comes back, the symbol is subscribed again, and it is looked up anew
 * first if it was marked deleted. Dispose undoes both subscriptions.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace ControlCenter.TickerTape
{
	/// <summary>
	/// Data of ticker tape symbol.
	/// </summary>
	internal class TickerTapeSymbolItemDataProvider : IDisposable
	{
		#region properties

		/// <summary>
		/// The symbol id.
		/// </summary>
		public string Id => this.Symbol.Id;

		/// <summary>
		/// The symbol.
		/// </summary>
		public Symbol Symbol { get; private set; }

		#endregion

		#region constructor

		/// <summary>
		/// Initializes a new instance of the <see cref="TickerTapeSymbolItemDataProvider"/> class.
		/// </summary>
		/// <param name="symbol">The symbol.</param>
		public TickerTapeSymbolItemDataProvider(Symbol symbol)
		{
			this.SetSymbol(symbol);

			// The handler is removed in Dispose; until then the global connections list keeps a
			// reference to this instance.
			TradingPlatform.BusinessLayer.Core.Instance.Connections.ConnectionStateChanged += this.Connections_ConnectionStateChanged;
		}

		#endregion

		#region public methods

		/// <summary>
		/// Performs provider instance disposing.
		/// </summary>
		public void Dispose()
		{
			TradingPlatform.BusinessLayer.Core.Instance.Connections.ConnectionStateChanged -= this.Connections_ConnectionStateChanged;

			if (this.Symbol != null)
				this.UnsubscribeSymbol(this.Symbol);

			this.Symbol = null;
		}

		#endregion

		#region private methods

		private void SetSymbol(Symbol symbol)
		{
			if (this.Symbol != null)
				this.UnsubscribeSymbol(this.Symbol);

			// A deleted symbol object is replaced by a fresh lookup built from its create info, so
			// the new subscription and the Symbol property both point at a live object.
			if (symbol.State == BusinessObjectState.Deleted)
				symbol = TradingPlatform.BusinessLayer.Core.Instance.GetSymbol(symbol.CreateInfo());

			this.SubscribeSymbol(symbol);
			this.Symbol = symbol;
		}

		private void UnsubscribeSymbol(Symbol symbol)
		{
			// The event removed here is chosen by the same HistoryType test as in SubscribeSymbol;
			// the two must stay in step or a handler would be left attached.
			if (symbol.HistoryType == HistoryType.Last)
				symbol.NewLast -= this.Symbol_NewLast;
			else if (symbol.HistoryType == HistoryType.Mark)
				symbol.NewMark -= this.Symbol_NewMark;
			else
				symbol.NewQuote -= this.Symbol_NewQuote;

			symbol.NewDayBar -= this.Symbol_NewDayBar;
		}

		private void SubscribeSymbol(Symbol symbol)
		{
			if (symbol.HistoryType == HistoryType.Last)
				symbol.NewLast += this.Symbol_NewLast;
			else if (symbol.HistoryType == HistoryType.Mark)
				symbol.NewMark += this.Symbol_NewMark;
			else
				symbol.NewQuote += this.Symbol_NewQuote;

			symbol.NewDayBar += this.Symbol_NewDayBar;
		}

		private void Symbol_NewDayBar(Symbol symbol, DayBar dayBar)
		{
		}
		private void Symbol_NewQuote(Symbol symbol, Quote quote)
		{
		}
		private void Symbol_NewMark(Symbol symbol, Mark mark)
		{
		}
		private void Symbol_NewLast(Symbol symbol, Last last)
		{
		}
		private void Connections_ConnectionStateChanged(object sender, ConnectionStateChangedEventArgs e)
		{
			// Only a change to Connected raised by a Connection whose id matches the symbol's
			// connection leads to a new subscription, and SetSymbol first unsubscribes the old
			// object.
			if (e.NewState != ConnectionState.Connected)
				return;
			if (!(sender is Connection connection))
				return;
			if (this.Symbol.ConnectionId.Equals(connection.Id))
				this.SetSymbol(this.Symbol);
		}

		#endregion
	}
}

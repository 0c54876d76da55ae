/*
 * Adds externally fed quotes to the emulator vendor. Quotes from PushNewMessageQuote go into a
 * QuoteProcessor that calls back into this class's IQuoteProcessor.Process. That method routes
 * each message by type and by the inherited subscription sets. One generator per symbol is created
 * on first subscription, kept in a concurrent dictionary and disposed on Disconnect. OnConnected
 * must run before quotes can be drained, because it starts the processor.
 */
using System.Collections.Concurrent;
using TradingEmulator.TradingSimulationWithExternalSorce;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingEmulator.TradingSimulationWithExternalSorce
{
	public abstract class TradeServerEmulatorVendorExternalQuoteGenerator : TradeServerEmulatorVendorBase, IQuoteProcessor
	{
		private readonly QuoteProcessor _quoteProcessor;

		private readonly ConcurrentDictionary<string, QuoteGeneratorFromExternalSource> _quoteGeneratorDictionary;

		public TradeServerEmulatorVendorExternalQuoteGenerator()
		{
			// Passing this closes the loop: buffered quotes come back through the explicit
			// IQuoteProcessor.Process below.
			_quoteProcessor = new QuoteProcessor(this);
			_quoteGeneratorDictionary = [];
		}

		public override void OnConnected(CancellationToken token)
		{
			_quoteProcessor.Start();
			base.OnConnected(token);
		}

		public override void Disconnect()
		{
			// The processor is stopped before the generators are disposed, so draining stops
			// before the generators go.
			_quoteProcessor.Stop();

			foreach (QuoteGeneratorFromExternalSource quoteGenerator in _quoteGeneratorDictionary.Values)
			{
				quoteGenerator.Dispose();
			}

			base.Disconnect();
		}

		public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters orderRequest)
		{
			// Crypto accounts skip the check. For other accounts, an order is refused when the
			// quoting currency differs from the account currency.
			if (orderRequest.Account is not CryptoAccount 
				&& orderRequest.Symbol.QuotingCurrency.CompareTo(orderRequest.Account.AccountCurrency) != 0)
			{
				return TradingOperationResult.CreateError(orderRequest.RequestId, "Account currency is currently incompatible.");
			}

			return base.PlaceOrder(orderRequest);
		}

		public override PingResult Ping()
		{
			// A backlog of more than 10000 buffered quotes is only logged; nothing is dropped or
			// throttled.
			if (_quoteProcessor.Count > 10000)
				Core.Instance.Loggers.Log($"{VendorName}: slow processing {_quoteProcessor.Count}");

			return base.Ping();
		}

		public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
		{
			// Checked before the base call so the stored DOM snapshot is pushed only when the
			// symbol was not yet in the level 2 set on entry.
			bool isFirstLevel2Subscription = !subscribedLevel2Symbols.Contains(parameters.SymbolId);

			base.SubscribeSymbol(parameters);

			if (isFirstLevel2Subscription)
			{
				lock (subscribedLevel2Symbols)
				{
					if (_quoteGeneratorDictionary.TryGetValue(parameters.SymbolId, out QuoteGeneratorFromExternalSource quoteGenerator))
					{
						this.PushMessage(quoteGenerator.GetWrappedDom());
					}
				}
			}

			// At most one generator per symbol; repeat subscriptions reuse it. Symbols missing
			// from the data source get none.
			if (_quoteGeneratorDictionary.ContainsKey(parameters.SymbolId))
				return;

			if (!dataSource.MessageSymbolDictionary.TryGetValue(parameters.SymbolId, out MessageSymbol cachedInst))
				return;

			QuoteGeneratorFromExternalSource qg = CreateQuoteGenerator(cachedInst);

			_quoteGeneratorDictionary[parameters.SymbolId] = qg;
			// Registered before InitializeStartValues, so a quote for this symbol that reaches
			// Process during initialization finds its generator and is not dropped.
			qg.InitializeStartValues();
		}

		protected void PushNewMessageQuote(MessageQuote item)
		{
			_quoteProcessor.Push(item);
		}

		protected abstract QuoteGeneratorFromExternalSource CreateQuoteGenerator(MessageSymbol cachedInst);

		void IQuoteProcessor.Process(MessageQuote l)
		{
			// Messages for symbols without a generator are discarded.
			if (!_quoteGeneratorDictionary.TryGetValue(l.SymbolId, out QuoteGeneratorFromExternalSource calculator))
				return;

			switch (l)
			{
				case Quote quote:
				{
					// A level 1 quote becomes a one-level book under source "ECN". Bid 99.5 × 10
					// and ask 100 × 5 give one bid level 99.5 × 10 and one ask level 100 × 5.
					if (calculator.GenerateLevel2FromLevel1 && subscribedLevel2Symbols.Contains(l.SymbolId))
					{
						this.PushMessage(new DOMQuote(l.SymbolId, quote.Time)
						{
							Asks = new List<Level2Quote>
							{
								new Level2Quote(QuotePriceType.Ask, l.SymbolId, "ECN", quote.Ask, quote.AskSize, quote.Time)
							},
							Bids = new List<Level2Quote>
							{
								new Level2Quote(QuotePriceType.Bid, l.SymbolId, "ECN", quote.Bid, quote.BidSize, quote.Time)
							}
						});
					}
					calculator.ProcessQuote(quote);
					SendLevel1(quote);
					break;
				}
				case DOMQuote depthOfMarket:

					// The same lock as in SubscribeSymbol, so the subscription check, the push and
					// the generator update happen together with respect to the snapshot push
					// there.
					lock (subscribedLevel2Symbols)
					{
						if (subscribedLevel2Symbols.Contains(l.SymbolId))
						{
							this.PushMessage(depthOfMarket);
						}
						calculator.ProcessQuote(depthOfMarket);
					}

					break;
				case Level2Quote l2:

					lock (subscribedLevel2Symbols)
					{
						if(subscribedLevel2Symbols.Contains(l2.SymbolId))
						{
							if(calculator.GenerateLevel2FromLevel1)
								this.PushMessage(new DOMQuote(l2.SymbolId, l2.Time));

							this.PushMessage(l2);
						}

						calculator.ProcessQuote(l2);
					}

					break;
				case Last last:
					SendLast(last);
					break;
				// An unsubscribed Mark, or any type not listed, matches no case and is dropped.
				case Mark mark when subscribedMarkSymbols.Contains(l.SymbolId):
					this.PushMessage(mark);
					break;
				// A DayBar goes out if the symbol has any of the four subscription kinds.
				case DayBar dayBar when subscribedLevelLastSymbols.Contains(l.SymbolId)
				                        || subscribedMarkSymbols.Contains(l.SymbolId)
				                        || subscribedLevel1Symbols.Contains(l.SymbolId)
				                        || subscribedLevel2Symbols.Contains(l.SymbolId):
					this.PushMessage(dayBar);
					break;
			}
		}

		protected override void SendLevel1(Quote quote)
		{
			// The last quote is cached even for symbols without a level 1 subscription.
			lastQuote[quote.SymbolId] = quote;
			if (subscribedLevel1Symbols.Contains(quote.SymbolId))
			{
				this.PushMessage(quote);
				//if level1 is last quote  for symbol Asset - need use it for cross course calculation(for applications)
				if (crossRatesHolder != null && dataSource.MessageSymbolDictionary.TryGetValue(quote.SymbolId, out MessageSymbol s)
					&& s.SymbolType is SymbolType.Forex or SymbolType.SyntheticForex)
				{
					// The cross rate uses the mid price, for example bid 1.1000 and ask 1.1002
					// give 1.1001.
					crossRatesHolder.UpdateCrossPrice(s.ProductAssetId, s.QuotingCurrencyAssetID, (quote.Bid + quote.Ask) / 2);
				}
			}
		}

		protected override void SendLast(Last last)
		{
			if (subscribedLevelLastSymbols.Contains(last.SymbolId))
			{
				this.PushMessage(last);
			}
		}
	}
}

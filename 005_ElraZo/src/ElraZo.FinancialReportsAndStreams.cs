/*
 * Builds two fundamentals reports for a symbol and turns the account and market WebSocket streams
 * into platform messages. The two report builders share one pattern: add the columns, fetch
 * fundamentals over REST, then flatten the first result into rows. The account handler fetches the
 * full order for each order event and pushes order updates. On a fill it also brings the
 * positionsById and positionsBySymbol caches in line with the broker's positions. The market
 * handler caches every quote in latestQuotes and pushes quotes, depth, day bars and last trades
 * only for symbols in the matching subscription sets.
 */
using System.Text.Json;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

namespace ElraZo;

public sealed partial class ElraZo : Vendor
{
	/// <summary>
	/// Returns a report with no columns when the settings hold no symbol. Cancellation, an empty
	/// fetch or an exception returns the columns with no rows. Otherwise each financial statement
	/// value becomes one row.
	/// </summary>
	private Report 낗(ReportRequestParameters x)
	{
		var result = new Report();

		if ( x.ReportType.Settings.GetValue< Symbol >( a.r.낭난() ) is not { } _symbol )
		{
			return result;
		}

		// Text columns come first, followed by numeric columns compared as doubles.
		result.AddColumn( a.r.넌낚(), ComparingType.String );

		result.AddColumn( a.r.넌냎(), ComparingType.String );

		result.AddColumn( a.r.냶냂(), ComparingType.String );

		result.AddColumn( a.r.넌낰(), ComparingType.String );

		result.AddColumn( a.r.넌낣(), ComparingType.String );

		result.AddColumn( a.r.넌냯(), ComparingType.String );

		result.AddColumn( a.r.냎넏(), ComparingType.Double );

		result.AddColumn( a.r.냎냧(), ComparingType.Double );

		result.AddColumn( a.r.냎냪(), ComparingType.Double );

		result.AddColumn( a.r.냎냟(), ComparingType.Double );

		result.AddColumn( a.r.냎넑(), ComparingType.Double );

		result.AddColumn( a.r.냎낵(), ComparingType.Double );

		result.AddColumn( a.r.냎났(), ComparingType.Double );

		result.AddColumn( a.r.냎낡(), ComparingType.Double );

		result.AddColumn( a.r.냎낲(), ComparingType.Double );

		result.AddColumn( a.r.냎낕(), ComparingType.Double );

		result.AddColumn( a.r.냶냖(), ComparingType.Double );

		result.AddColumn( a.r.냶냋(), ComparingType.Double );

		result.AddColumn( a.r.냎낢(), ComparingType.Double );

		result.AddColumn( a.r.냎낶(), ComparingType.Double );

		result.AddColumn( a.r.냶냐(), ComparingType.Double );

		result.AddColumn( a.r.냎낾(), ComparingType.Double );

		result.AddColumn( a.r.냎낓(), ComparingType.Double );

		// Checked after the columns are added, so a cancelled request still returns the headers
		// without a REST call.
		if ( x.CancellationToken.IsCancellationRequested )
		{
			return result;
		}

		try
		{
			// Only the selected symbol's id is requested, and the token lets the REST call stop
			// early.
			var _financialRootObjects = restClient.GetFinancials( [ _symbol.Id ], x.CancellationToken );

			// Only the first root object is used; an empty sequence or a null first element gives
			// a headers-only report.
			if ( !_financialRootObjects.Any() || 
			    _financialRootObjects.FirstOrDefault() is not { } _financialRootObject )
			{
				return result;
			}

			// Each result's statement array is flattened, skipping empty ones, then each
			// statement's Values. Every value becomes one row, so two statements with three values
			// each give six rows.
			result.Rows.AddRange( 
				_financialRootObject.Results.Select( a => a.FinancialStatement )
					.Where( a => a.Length is not 0 )
					.SelectMany( a => a )
					.SelectMany( a => a.Values )
					.Select( Convert ) );
		}
		catch ( Exception e )
		{
			// Any failure during fetch or conversion is logged, and the headers are returned
			// rather than a partial error.
			Core.Instance.Loggers.Log( e );
			return result;
		}

		return result;
		
		// Values are positional, so keep them in step with the AddColumn sequence when editing
		// either one. Numeric entries all follow the same pattern: the field's 넌化 takes the
		// matching Ratios entry's 제어 result and that result's 냀냎.
		ReportRow Convert( global::ElraZo.RestApi.Models.Fundamentals.EarningReports _earningReports )
		{
			return new ReportRow
			{
				Values =
				[
					_earningReports.PeriodDate,
					_earningReports.Link,
					_earningReports.Year,
					_earningReports.FiscalMonth.寧어()[ 넌넌醴敎 ],
					_earningReports.FiscalQuarter.寧어()[ 넌넌醴敎 ],
					_earningReports.FiscalQuarter.寧어()[ 넌넌醴敎 ],
					_earningReports.EPSDiluted.넌化( _earningReports.Ratios.EPSDiluted.제어(), _earningReports.Ratios.EPSDiluted.제어().냀냎() ),
					_earningReports.EPSBasic.넌化( _earningReports.Ratios.EPSBasic.제어(), _earningReports.Ratios.EPSBasic.제어().냀냎() ),
					_earningReports.Revenue.넌化( _earningReports.Ratios.Revenue.제어(), _earningReports.Ratios.Revenue.제어().냀냎() ),
					_earningReports.OperatingExpense.넌化( _earningReports.Ratios.OperatingExpense.제어(), _earningReports.Ratios.OperatingExpense.제어().냀냎() ),
					_earningReports.EBITDA.넌化( _earningReports.Ratios.EBITDA.제어(), _earningReports.Ratios.EBITDA.제어().냀냎() ),
					_earningReports.IncomeTax.넌化( _earningReports.Ratios.IncomeTax.제어(), _earningReports.Ratios.IncomeTax.제어().냀냎() ),
					_earningReports.CostOfRevenue.넌化( _earningReports.Ratios.CostOfRevenue.제어(), _earningReports.Ratios.CostOfRevenue.제어().냀냎() ),
					_earningReports.GrossIncome.넌化( _earningReports.Ratios.GrossIncome.제어(), _earningReports.Ratios.GrossIncome.제어().냀냎() ),
					_earningReports.NetIncome.넌化( _earningReports.Ratios.NetIncome.제어(), _earningReports.Ratios.NetIncome.제어().냀냎() ),
					_earningReports.FreeCashFlow.넌化( _earningReports.Ratios.FreeCashFlow.제어(), _earningReports.Ratios.FreeCashFlow.제어().냀냎() ),
					_earningReports.NetCash.넌化( _earningReports.Ratios.NetCash.제어(), _earningReports.Ratios.NetCash.제어().냀냎() ),
					_earningReports.RetainedEarnings.넌化( _earningReports.Ratios.RetainedEarnings.제어(), _earningReports.Ratios.RetainedEarnings.제어().냀냎() ),
					_earningReports.IncomeAfterTax.넌化( _earningReports.Ratios.IncomeAfterTax.제어(), _earningReports.Ratios.IncomeAfterTax.제어().냀냎() ),
					_earningReports.FederalIncomeTax.넌化( _earningReports.Ratios.FederalIncomeTax.제어(), _earningReports.Ratios.FederalIncomeTax.제어().냀냎() ),
					_earningReports.TaxesPayable.넌化( _earningReports.Ratios.TaxesPayable.제어(), _earningReports.Ratios.TaxesPayable.제어().냀냎() ),
					_earningReports.TAccountsPayable.넌化( _earningReports.Ratios.AccountsPayable.제어(), _earningReports.Ratios.AccountsPayable.제어().냀냎() ),
					_earningReports.DividendsPayable.넌化( _earningReports.Ratios.DividendsPayable.제어(), _earningReports.Ratios.DividendsPayable.제어().냀냎() ),
					_earningReports.DocType,
					_earningReports.AuditInformation
				]
			};
		}
	}

	/// <summary>
	/// Same flow and columns as the statement report, but the rows come from each result's Earning
	/// arrays.
	/// </summary>
	private Report 냕(ReportRequestParameters x)
	{
		var result = new Report();

		if ( x.ReportType.Settings.GetValue< Symbol >( a.r.낭난() ) is not { } _symbol )
		{
			return result;
		}

		result.AddColumn( a.r.넌낚(), ComparingType.String );

		result.AddColumn( a.r.넌냎(), ComparingType.String );

		result.AddColumn( a.r.냶냂(), ComparingType.String );

		result.AddColumn( a.r.넌낰(), ComparingType.String );

		result.AddColumn( a.r.넌낣(), ComparingType.String );

		result.AddColumn( a.r.넌냯(), ComparingType.String );

		result.AddColumn( a.r.냎넏(), ComparingType.Double );

		result.AddColumn( a.r.냎냧(), ComparingType.Double );

		result.AddColumn( a.r.냎냪(), ComparingType.Double );

		result.AddColumn( a.r.냎냟(), ComparingType.Double );

		result.AddColumn( a.r.냎넑(), ComparingType.Double );

		result.AddColumn( a.r.냎낵(), ComparingType.Double );

		result.AddColumn( a.r.냎났(), ComparingType.Double );

		result.AddColumn( a.r.냎낡(), ComparingType.Double );

		result.AddColumn( a.r.냎낲(), ComparingType.Double );

		result.AddColumn( a.r.냎낕(), ComparingType.Double );

		result.AddColumn( a.r.냶냖(), ComparingType.Double );

		result.AddColumn( a.r.냶냋(), ComparingType.Double );

		result.AddColumn( a.r.냎낢(), ComparingType.Double );

		result.AddColumn( a.r.냎낶(), ComparingType.Double );

		result.AddColumn( a.r.냶냐(), ComparingType.Double );

		result.AddColumn( a.r.냎낾(), ComparingType.Double );

		result.AddColumn( a.r.냎낓(), ComparingType.Double );
		
		if ( x.CancellationToken.IsCancellationRequested )
		{
			return result;
		}

		try
		{
			var _financialRootObjects = restClient.GetFinancials( [ _symbol.Id ], x.CancellationToken );

			if ( !_financialRootObjects.Any() || 
			    _financialRootObjects.FirstOrDefault() is not { } _financialRootObject )
			{
				return result;
			}

			// An earnings result with an empty array adds nothing, while the other results still
			// contribute rows.
			result.Rows.AddRange( 
				_financialRootObject.Results.Select( a => a.Earning )
					.Where( a => a.Length is not 0 )
					.SelectMany( a => a )
					.SelectMany( a => a.Values )
					.Select( Convert ) );
		}
		catch ( Exception e )
		{
			Core.Instance.Loggers.Log( e );
			return result;
		}

		return result;
		
		// Unlike the statement mapping, the EPS entries take their argument from their own field's
		// 제어 rather than from Ratios. Three entries start from OperatingExpense, each with a
		// different ratio.
		ReportRow Convert( global::ElraZo.RestApi.Models.Fundamentals.EarningReports _earningReports )
		{
			return new ReportRow
			{
				Values =
				[
					_earningReports.PeriodDate,
					_earningReports.Link,
					_earningReports.Year,
					_earningReports.EPSDiluted.넌化( _earningReports.EPSDiluted.제어(), _earningReports.EPSDiluted.제어().냀냎() ),
					_earningReports.EPSBasic.넌化( _earningReports.EPSBasic.제어(), _earningReports.EPSBasic.제어().냀냎() ),
					_earningReports.Revenue.넌化( _earningReports.Ratios.Revenue.제어(), _earningReports.Ratios.Revenue.제어().냀냎() ),
					_earningReports.EBITDA.넌化( _earningReports.Ratios.EBITDA.제어(), _earningReports.Ratios.EBITDA.제어().냀냎() ),
					_earningReports.OperatingExpense.넌化( _earningReports.Ratios.OperatingExpense.제어(), _earningReports.Ratios.OperatingExpense.제어().냀냎() ),
					_earningReports.OperatingExpense.넌化( _earningReports.Ratios.SalesGeneralAndAdmin.제어(), _earningReports.Ratios.SalesGeneralAndAdmin.제어().냀냎() ),
					_earningReports.OperatingExpense.넌化( _earningReports.Ratios.ResearchAndDevelopment.제어(), _earningReports.Ratios.ResearchAndDevelopment.제어().냀냎() ),
					_earningReports.IncomeTax.넌化( _earningReports.Ratios.IncomeTax.제어(), _earningReports.Ratios.IncomeTax.제어().냀냎() ),
					_earningReports.CostOfRevenue.넌化( _earningReports.Ratios.CostOfRevenue.제어(), _earningReports.Ratios.CostOfRevenue.제어().냀냎() ),
					_earningReports.GrossIncome.넌化( _earningReports.Ratios.GrossIncome.제어(), _earningReports.Ratios.GrossIncome.제어().냀냎() ),
					_earningReports.NetIncome.넌化( _earningReports.Ratios.NetIncome.제어(), _earningReports.Ratios.NetIncome.제어().냀냎() ),
					_earningReports.NetCash.넌化( _earningReports.Ratios.NetCash.제어(), _earningReports.Ratios.NetCash.제어().냀냎() ),
					_earningReports.IncomeAfterTax.넌化( _earningReports.Ratios.IncomeAfterTax.제어(), _earningReports.Ratios.IncomeAfterTax.제어().냀냎() ),
					_earningReports.FederalIncomeTax.넌化( _earningReports.Ratios.FederalIncomeTax.제어(), _earningReports.Ratios.FederalIncomeTax.제어().냀냎() ),
					_earningReports.TaxesPayable.넌化( _earningReports.Ratios.TaxesPayable.제어(), _earningReports.Ratios.TaxesPayable.제어().냀냎() )
				]
			};
		}
	}

	/// <summary>
	/// Logs the socket exception message at Error level after a fixed prefix. The connection itself
	/// is left untouched.
	/// </summary>
	private void OnStreamError( object? x, SuperSocket.ClientEngine.ErrorEventArgs y )
	{
		Core.Instance.Loggers.Log( a.r.냎낻() + y.Exception.Message, LoggingLevel.Error );
	}

	/// <summary>
	/// Each raw account message is deserialized and routed by its runtime type; empty frames are
	/// ignored.
	/// </summary>
	private void OnAccountStreamMessage( object? x, WebSocket4Net.MessageReceivedEventArgs y )
	{
		if ( string.IsNullOrEmpty( y.Message ) )
		{
			return;
		}

		try
		{
			// A fresh options object carrying the account converter is built per message. The
			// switch below matches the derived type that deserialization returns, and unlisted
			// types or null fall through with no action.
			var _jsonSerializerOptions = new JsonSerializerOptions();

			_jsonSerializerOptions.Converters.Add( new global::ElraZo.WebSocketApi.Account.MessageAccountConverter() );

			switch ( JsonSerializer.Deserialize< global::ElraZo.WebSocketApi.Account.MessageAccountBase >( y.Message, _jsonSerializerOptions ) )
			{
				// Heartbeats carry nothing to forward.
				case global::ElraZo.WebSocketApi.Account.MessageAccountEventHeartbeat: return;

				// Broker-side errors are logged at Trading level and not raised.
				case global::ElraZo.WebSocketApi.Account.MessageAccountError _error:
				{
					Core.Instance.Loggers.Log( a.r.냎냐() + _error.Error, LoggingLevel.Trading );

					return;
				}
				case global::ElraZo.WebSocketApi.Account.MessageAccountEventOrder _order:
				{
					// The event supplies only account, id and status, so the full order is fetched
					// over REST before conversion.
					var _norbefenOrder = restClient.GetOrder( _order.Account, _order.Id.ToString(), CancellationToken.None ).Order.FirstOrDefault()!;

					// The status from the stream replaces the fetched status, so the converted
					// order reflects this event.
					_norbefenOrder.Status = _order.Status;

					var _messageOpenOrder = BrokerageOrderToTPOpenOrder( _norbefenOrder, _order.Account );

					// A fill closes the open order and refreshes positions, and a cancel or reject
					// only closes it. Any other status pushes the order as still open. Every path
					// that reaches the end of this switch then pushes an order-history entry.
					switch ( _messageOpenOrder.Status )
					{
						case OrderStatus.Filled: //fill

							PushMessage( new MessageCloseOrder { OrderId = _messageOpenOrder.OrderId } );

							try
							{
								// When the broker returns a position list, the caches are rebuilt
								// from it. Otherwise, control drops to the single-symbol fallback
								// below.
								if ( restClient.GetPositions( _order.Account, CancellationToken.None ).Positions is
									{ Position: { } _norbefenPositions } )
								{
									// Key snapshots taken before the loop mark what to drop. For
									// example, cached ids {1,2,3} and returned ids {1,3} leave 2,
									// which is then closed.
									var _removals = new HashSet< int >( positionsById.Keys );

									var _symbols = new HashSet< string >( positionsBySymbol.Keys );

									// Every returned position is pushed and written to both
									// caches, replacing any earlier entry with the same id or
									// symbol.
									foreach ( var _norbefenPosition in _norbefenPositions )
									{
										var _messageOpenPosition = BrokeragePositionToTPOpenPosition( _norbefenPosition, _order.Account );

										PushMessage( _messageOpenPosition );

										positionsById[ _norbefenPosition.Id ] = _norbefenPosition;

										positionsBySymbol[ _norbefenPosition.Symbol ] = _norbefenPosition;

										_removals.Remove( _norbefenPosition.Id );

										_symbols.Remove( _norbefenPosition.Symbol );
									}

									// Ids the broker no longer reports get a close message and
									// leave the id cache.
									foreach ( var _id in _removals )
									{
										PushMessage( new MessageClosePosition { PositionId = _id.ToString() } );

										positionsById.TryRemove( _id, out _ );
									}

									// Stale symbols are only dropped from the symbol cache, since
									// the close message was already sent by id.
									foreach ( var _symbol in _symbols )
									{
										positionsBySymbol.TryRemove( _symbol, out _ );
									}

									break;
								}

								// Without a list, the cached position whose symbol key equals the
								// order's SymbolId is closed and removed from both caches.
								if ( positionsBySymbol.TryRemove( _messageOpenOrder.SymbolId, out var _position ) )
								{
									PushMessage( new MessageClosePosition { PositionId = _position.Id.ToString() } );

									positionsById.TryRemove( _position.Id, out _ );
								}

								break;
							}
							catch ( Exception e )
							{
								// A position refresh failure is logged, but the order-history
								// entry below is still pushed.
								Core.Instance.Loggers.Log( e );
							}
							break;

						case OrderStatus.Cancelled: //cancel
						case OrderStatus.Refused: //reject

							PushMessage( new MessageCloseOrder { OrderId = _messageOpenOrder.OrderId } );

							break;

						default:

							PushMessage( _messageOpenOrder );

							break;
					}

					// Built from the converted order, so it carries the status from the stream.
					var _messageOrderHistory = new MessageOrderHistory( _messageOpenOrder );

					PushMessage( _messageOrderHistory );

					break;
				}
			}
		}
		catch ( Exception e )
		{
			Core.Instance.Loggers.Log( e );
		}
	}
	
	/// <summary>
	/// Each market message is deserialized and routed by type. Pushes are gated on subscriptions,
	/// but quotes are always cached.
	/// </summary>
	private void OnMarketStreamMessage( object? x, WebSocket4Net.MessageReceivedEventArgs y )
	{
		if ( string.IsNullOrEmpty( y.Message ) )
		{
			return;
		}

		try
		{
			var _jsonSerializerOptions = new JsonSerializerOptions();

			_jsonSerializerOptions.Converters.Add( new global::ElraZo.WebSocketApi.Market.MarketEventJsonConverter() );

			switch ( JsonSerializer.Deserialize< global::ElraZo.WebSocketApi.Market.MessageMarketEventBase >( y.Message, _jsonSerializerOptions ) )
			{
				case global::ElraZo.WebSocketApi.Market.MessageMarketEventQuote _quote:
				{
					// The quote time is the later of the ask and bid times, in Unix milliseconds.
					// For example, an ask at 1000 and a bid at 1500 give 1500 ms after the epoch,
					// in UTC.
					var _quoteOutput = new Quote( _quote.Symbol, _quote.Bid, _quote.BidSize, _quote.Ask, _quote.AskSize, DateTimeOffset.FromUnixTimeMilliseconds( Math.Max( _quote.AskDate, _quote.BidDate ) ).UtcDateTime );

					// Cached before the subscription checks, so the latest quote is kept for every
					// symbol that streams.
					latestQuotes[ _quoteOutput.SymbolId ] = _quoteOutput;
					
					if ( quoteSubscriptions.Contains( _quote.Symbol ) )
					{
						PushMessage( _quoteOutput );
					}

					if ( depthSubscriptions.Contains( _quote.Symbol ) )
					{
						// Depth is a single ask level and a single bid level taken from the quote,
						// each stamped with its own side's time. The DOM snapshot itself is
						// stamped with the current UTC time.
						PushMessage( new DOMQuote( _quoteOutput.SymbolId, Core.Instance.TimeUtils.DateTimeUtcNow )
						{
							Asks = [ new Level2Quote( QuotePriceType.Ask, _quoteOutput.SymbolId, a.r.냮(), _quoteOutput.Ask, _quoteOutput.AskSize, DateTimeOffset.FromUnixTimeMilliseconds( _quote.AskDate ).UtcDateTime ) ],

							Bids = [ new Level2Quote( QuotePriceType.Bid, _quoteOutput.SymbolId, a.r.냮(), _quoteOutput.Bid, _quoteOutput.BidSize, DateTimeOffset.FromUnixTimeMilliseconds( _quote.BidDate ).UtcDateTime ) ]
						} );
					}
				}
					break;

				// Trade events are ignored; last prices come from time-and-sale events instead.
				case global::ElraZo.WebSocketApi.Market.MessageMarketEventTrade:
					break;

				case global::ElraZo.WebSocketApi.Market.MessageMarketEventSummary _summary:
				{
					// A summary is forwarded as a day bar if the symbol has any quote, depth or
					// trade subscription. The bar is stamped with the current time, not a time
					// from the stream.
					if ( quoteSubscriptions.Contains( _summary.Symbol ) || depthSubscriptions.Contains( _summary.Symbol ) || tradeSubscriptions.Contains( _summary.Symbol ) )
					{
						PushMessage( new DayBar( _summary.Symbol, Core.Instance.TimeUtils.DateTimeUtcNow )
						{
							Open = _summary.Open,

							High = _summary.High,

							Low = _summary.Low,

							PreviousClose = _summary.PrevClose
						} );
					}
				}
					break;

				case global::ElraZo.WebSocketApi.Market.MessageMarketEventTimeSale _timeSale:
				{
					if ( tradeSubscriptions.Contains( _timeSale.Symbol ) )
					{
						// The aggressor side is computed from the sale's bid, ask and last price
						// by the platform helper.
						PushMessage( new Last( _timeSale.Symbol, _timeSale.Last, _timeSale.Size, DateTimeOffset.FromUnixTimeMilliseconds( _timeSale.Date ).UtcDateTime ) { AggressorFlag = AggressorFlagCalculator.CalculateAggressorFlag( _timeSale.Bid, _timeSale.Ask, _timeSale.Last ) } );
					}
				}
					break;
			}
		}
		catch ( Exception e )
		{
			Core.Instance.Loggers.Log( e );
		}
	}
}

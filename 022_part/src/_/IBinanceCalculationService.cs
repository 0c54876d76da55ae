/*
 * Declares contracts and small types for a Binance vendor layer, with no behavior of its own:
 * calculation, stream connection, history loading and a fluent request builder, plus enums for
 * states, modes and data sources. The two history delegates take a long from/to range and a
 * cancellation token and return an awaitable Binance response holding an array of items that
 * implement IBinanceUniqueObject. That same constraint applies to the history loader's type
 * parameter. Every builder method returns the builder, so calls can be chained before Build yields
 * a BinanceVendorServices.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading;
using System.Threading.Tasks;
using BinanceAPI.Models.Trading;

namespace 낙
{
	/// <summary>
	/// OpenPosition and ClosePosition carry Description attributes with display text, but None has
	/// none, so code that reads the attribute must handle its absence.
	/// </summary>
	enum PositionActionType : int
	{
		None = 0,

		[Description("Open position")]
		OpenPosition = 1,

		[Description("Close position")]
		ClosePosition = 2,
	}

	interface IBinanceCalculationService
	{
		double Calculate(TradingPlatform.BusinessLayer.Side side, double firstValue, double secondValue, double thirdValue, double fourthValue);

		string GetSymbolName(BinanceAPI.Models.MarketData.BinanceSymbol symbol);

		double Calculate(double firstValue, double secondValue, double thirdValue, int precision);

		double Calculate(OrderMarginRequest data);
	}

	interface IBinanceStreamConnection
	{
		StreamConnectionManager.Models.StreamConnectionManagerConfig CreateConfig(CancellationToken token);

		void Start(CancellationToken token);

		void Stop();

		/// <summary>
		/// Failure is reported through the out parameter rather than a return value, so callers
		/// inspect error after the call.
		/// </summary>
		void Connect(CancellationToken token, out BinanceAPI.Models.BinanceError error);
	}

	delegate void UniqueObjectsReceivedHandler(IList<IBinanceUniqueObject> items, bool isSnapshot);

	interface IBinanceHistoryLoader<T> where T : IBinanceUniqueObject
	{
		bool AllowSingleSymbolLoading
		{
			get;
		}

		IEnumerable<T> Load(BinanceHistoryLoadingParameters request);
	}

	/// <summary>
	/// Numbering starts at 1, so default(LoadingMode) is 0 and matches no named member.
	/// </summary>
	enum LoadingMode : int
	{
		Single = 1,
		Multiple = 2,
	}

	interface IBinanceRequestBuilder
	{
		IBinanceRequestBuilder WithPart1();

		IBinanceRequestBuilder WithPart2();

		IBinanceRequestBuilder WithPart3();

		IBinanceRequestBuilder WithPart4();

		IBinanceRequestBuilder WithPart5();

		IBinanceRequestBuilder WithPart6();

		IBinanceRequestBuilder WithPart7();

		IBinanceRequestBuilder WithPart8();

		IBinanceRequestBuilder WithPart9();

		IBinanceRequestBuilder WithPart10();

		IBinanceRequestBuilder WithPart11();

		IBinanceRequestBuilder WithPart12();

		IBinanceRequestBuilder WithPart13();

		IBinanceRequestBuilder WithPart14();

		IBinanceRequestBuilder WithPart15();

		BinanceVendorServices Build();
	}

	enum ConnectionState : int
	{
		Disconnected = 0,
		Connecting = 1,
		Connected = 2,
	}

	/// <summary>
	/// Differs from HistoryRequest only by the leading symbol argument.
	/// </summary>
	delegate Task<BinanceAPI.Clients.Models.BinanceResponse<T[]>> SymbolHistoryRequest<T>(string symbol, long from, long to, CancellationToken token) where T : IBinanceUniqueObject;
	delegate Task<BinanceAPI.Clients.Models.BinanceResponse<T[]>> HistoryRequest<T>(long from, long to, CancellationToken token) where T : IBinanceUniqueObject;

	enum RequestStatus : int
	{
		None = 0,
		Success = 1,
		Failed = 2,
	}

	enum SubscriptionType : int
	{
		Default = 0,
		Extended = 1,
	}

	enum DataSourceType : int
	{
		Unknown = 0,
		Spot = 1,
		Futures = 2,
	}
}

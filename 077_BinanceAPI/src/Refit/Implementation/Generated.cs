/*
 * Implements the library's Binance REST interfaces (futures, spot, margin and portfolio-margin
 * endpoints) as small classes that forward every call to Refit. Each class keeps the HttpClient
 * and IRequestBuilder passed to its constructor. Each method packs its arguments into an object
 * array in declaration order and asks the request builder for the request function of the
 * interface method with that exact name and parameter-type list. It then invokes that function
 * with the client and the arguments and awaits the Task<ApiResponse<T>> it returns. No method here
 * builds URLs, signs requests or parses JSON; the Refit attributes on the interfaces and the
 * request builder decide all of that. The static Initialize method only keeps the nested classes
 * from being trimmed away, since no code in this file constructs them.
 */
using System;
using System.Reflection;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Net.Http;
using Refit;
using Refit.Implementation;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using BinanceAPI;
using System.Runtime.CompilerServices;

#pragma warning disable CS8019 // warning CS8019: Unnecessary using directive.
using BinanceAPI.QueryParams;
using BinanceAPI.Models.MarketData;
using BinanceAPI.Models.Trading;
using BinanceAPI;
using BinanceAPI;
using BinanceAPI.QueryParams;
using BinanceAPI.Models.MarketData;
using BinanceAPI.Models.Trading;
using BinanceAPI;
using BinanceAPI.QueryParams;
using BinanceAPI.Models.Trading;
using BinanceAPI.Models.MarketData;
#pragma warning restore CS8019 // warning CS8019: Unnecessary using directive.

#pragma warning disable
namespace Refit.Implementation
{
    /// <summary>
    /// Static container for the interface implementations below. ExcludeFromCodeCoverage keeps this
    /// pass-through code out of coverage figures, DebuggerNonUserCode makes the debugger step over
    /// it into caller or library code, and EditorBrowsable(Never) hides it from IntelliSense. The
    /// class is internal and every nested class has no access modifier, which makes it private, so
    /// callers only reach these types through the BinanceAPI interfaces they implement.
    /// </summary>
    [ExcludeFromCodeCoverage]
    [DebuggerNonUserCode]
    [global::BinanceAPIRefitInternalGenerated.Preserve]
    [Obfuscation(Exclude = true)]
    [EditorBrowsable(EditorBrowsableState.Never)]
    internal static class Generated
    {
        /// <summary>
        /// ModuleInitializer makes the runtime call Initialize once, when this assembly's module is
        /// first loaded. The body is empty because what matters is the DynamicDependency attribute,
        /// which tells the IL trimmer to keep every member of Generated, nested private classes
        /// included, whenever Initialize is kept. No code in this file references the nested
        /// classes directly, so without this method a trimmed build could strip the
        /// implementations. Removing the method, or either attribute, can leave the interfaces
        /// without an implementation at run time.
        /// </summary>
        [ModuleInitializer]
        [DynamicDependency(DynamicallyAccessedMemberTypes.All, typeof(Refit.Implementation.Generated))]
        public static void Initialize()
        {
        }

        /// <summary>
        /// Implements IBinanceCoinMFuturesMarketDataApi. Every method has the same four steps:
        /// build the argument array, fetch the request function by method name and Type list, call
        /// it with Client, then await the cast task. The name strings and Type arrays must stay in
        /// step with the interface declarations, because the request builder finds the interface
        /// method through them and not through this class's own signatures.
        /// </summary>
        [ExcludeFromCodeCoverage]
        [DebuggerNonUserCode]
        [global::BinanceAPIRefitInternalGenerated.Preserve]
        [Obfuscation(Exclude = true)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        class BinanceAPIIBinanceCoinMFuturesMarketDataApi : global::BinanceAPI.IBinanceCoinMFuturesMarketDataApi
        {
            /// <summary>
            /// Nothing in this file calls this constructor, so keep the (HttpClient,
            /// IRequestBuilder) parameter order that Refit uses when it creates the implementation
            /// for the interface. Both objects are kept for the life of the instance and are shared
            /// by all of its methods.
            /// </summary>
            public BinanceAPIIBinanceCoinMFuturesMarketDataApi(HttpClient client, IRequestBuilder requestBuilder)
            {
                // Stored without a null check. A null builder does not fail here; it fails with a
                // NullReferenceException on the first method call, when
                // BuildRestResultFuncForMethod is invoked on it.
                this.requestBuilder = requestBuilder;

                // The client is passed unchanged to every request function. Its BaseAddress,
                // default headers and timeout, set by whoever created it, therefore apply to every
                // call made through this instance.
                Client = client;
            }

            /// <summary>
            /// Get-only, so the client cannot be swapped after construction. Every method reads it
            /// when calling the request function.
            /// </summary>
            public HttpClient Client { get; }
            /// <summary>
            /// Shared by all methods of the class. It turns a method name plus parameter-type list
            /// into the function that builds, sends and reads the HTTP request.
            /// </summary>
            readonly IRequestBuilder requestBuilder;
            /// <summary>
            /// Parameter-type list for TestConnectivityAsync, created once per class rather than on
            /// every call. Its length and order must match the interface signature exactly. Here it
            /// is a single CancellationToken, so the lookup matches the declaration that takes only
            /// a token.
            /// </summary>
            static readonly Type[] ______typeParameters = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Sends the request described by the interface's TestConnectivityAsync declaration and
            /// returns Refit's wrapper, which carries status code, headers and content together.
            /// Because the return type is ApiResponse&lt;T&gt;, Refit reports a non-success HTTP
            /// status inside the wrapper rather than by throwing, so callers must inspect it.
            /// </summary>
            public async Task<ApiResponse<object>> TestConnectivityAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                // The token goes into the array like any other value. Refit recognises a
                // CancellationToken parameter and uses it to cancel the HTTP call, instead of
                // sending it as request data.
                var arguments = new object[] { cancellation };
                // Looks up the interface method by this exact string. If the interface method is
                // renamed without updating the string, or its parameters change without updating
                // the Type array, the lookup misses at the moment this line runs, not at compile
                // time.
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "TestConnectivityAsync",
                    ______typeParameters
                );

                // The request function returns object, so the cast must name the same
                // ApiResponse<T> the interface declares, or it throws InvalidCastException.
                // ConfigureAwait(false) lets the continuation run off the caller's synchronization
                // context, so a caller that blocks on the task from a single-threaded context does
                // not deadlock.
                return await ((Task<ApiResponse<object>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Holds the same single CancellationToken as ______typeParameters, but each method
            /// keeps its own array. Editing one signature therefore never disturbs another method's
            /// lookup.
            /// </summary>
            static readonly Type[] ______typeParameters0 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// The result type BinanceExchangeInfo comes only from the interface declaration. This
            /// method has no try/catch, so any exception raised while sending the request or
            /// reading the response passes straight to the caller through the await.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceExchangeInfo>> GetExchangeInfoAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                // With only the token in the array, everything else about this request, such as
                // path and verb, comes from the interface's declaration of GetExchangeInfoAsync.
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetExchangeInfoAsync",
                    ______typeParameters0
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceExchangeInfo>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Three entries, because the lookup compares whole signatures. { string, int,
            /// CancellationToken } must match the interface's (symbol, limit, cancellation) in that
            /// order. Swapping symbol and limit in the interface without changing this array would
            /// make the lookup fail.
            /// </summary>
            static readonly Type[] ______typeParameters1 = new Type[] { typeof(string), typeof(int), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Forwards symbol and limit without checking them. An empty or null symbol, or a zero
            /// or negative limit, is sent as given.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceOrderBook>> GetOrderBookAsync(
                string symbol,
                int limit,
                global::System.Threading.CancellationToken cancellation)
            {
                // Example: GetOrderBookAsync("BTCUSD_PERP", 100, token) gives arguments {
                // "BTCUSD_PERP", boxed 100, token }. The int is boxed to fit object[], and
                // position i of this array pairs with position i of ______typeParameters1.
                var arguments = new object[] { symbol, limit, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetOrderBookAsync",
                    ______typeParameters1
                );

                // The cast target, ApiResponse<BinanceOrderBook>, must be the same T the interface
                // returns, or the cast from object fails at run time.
                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceOrderBook>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Five entries. The two long values must also be long in the interface, because
            /// typeof(long) does not match an int or DateTime parameter and the lookup would miss.
            /// </summary>
            static readonly Type[] ______typeParameters2 = new Type[] { typeof(string), typeof(string), typeof(long), typeof(long), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Passes symbol, interval and the two range bounds straight through. This method does
            /// not check that start precedes end or that interval is non-empty.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceBar[]>> GetCandlestickDataAsync(
                string symbol,
                string interval,
                long start,
                long end,
                global::System.Threading.CancellationToken cancellation)
            {
                // start and end are boxed as long and reach the request function exactly as
                // passed. Any conversion of these values into query text happens in the request
                // builder, not here.
                var arguments = new object[] { symbol, interval, start, end, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetCandlestickDataAsync",
                    ______typeParameters2
                );

                // The result is an array of BinanceBar. An empty array and a null Content are both
                // possible outcomes of the request function, and this method handles neither.
                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceBar[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Single-token list again. This endpoint takes no symbol argument, so nothing in this
            /// method narrows the request to one instrument.
            /// </summary>
            static readonly Type[] ______typeParameters3 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Returns ApiResponse&lt;BinanceSymbolPriceTicker[]&gt;. Callers should read the
            /// wrapper's status before using Content, since an error response is reported inside
            /// it.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceSymbolPriceTicker[]>> GetPriceTickersAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetPriceTickersAsync",
                    ______typeParameters3
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceSymbolPriceTicker[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Type list for GetTickersAsync: just the token, so the interface method must take no
            /// other parameters.
            /// </summary>
            static readonly Type[] ______typeParameters4 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Like GetPriceTickersAsync, this takes only a token and forwards no filter. The two
            /// differ only in the interface method they resolve to and in the element type,
            /// BinanceTicker.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTicker[]>> GetTickersAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetTickersAsync",
                    ______typeParameters4
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTicker[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Token-only list. It is kept separate from the other token-only arrays so that each
            /// method's lookup stays independent.
            /// </summary>
            static readonly Type[] ______typeParameters5 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Resolves to the interface's GetBookTickersAsync and yields an array of
            /// BinanceOrderBookTicker. This method forwards no symbol filter.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceOrderBookTicker[]>> GetBookTickersAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetBookTickersAsync",
                    ______typeParameters5
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceOrderBookTicker[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// First entry is the query-parameter object type. The lookup requires
            /// BinanceTradesQueryParams exactly; a base or derived type in the interface signature
            /// would not match this list.
            /// </summary>
            static readonly Type[] ______typeParameters6 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceTradesQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Passes one query-parameter object plus the token. How that object's properties
            /// become query-string entries is decided by the interface attributes and the request
            /// builder, not by this method.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTrade[]>> GetRecentTradesAsync(
                global::BinanceAPI.QueryParams.BinanceTradesQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                // queryParams is placed in the array by reference and is not checked for null. A
                // null object is forwarded to the request function as is.
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetRecentTradesAsync",
                    ______typeParameters6
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTrade[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// { BinanceTradesQueryParams, string, CancellationToken }: the string is apiKey. Its
            /// position in this list must match its position in the interface.
            /// </summary>
            static readonly Type[] ______typeParameters7 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceTradesQueryParams), typeof(string), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// apiKey is an ordinary string argument here. Where it ends up in the request is set
            /// by the interface's declaration of that parameter, not by this method.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTrade[]>> GetTradesHistoryAsync(
                global::BinanceAPI.QueryParams.BinanceTradesQueryParams queryParams,
                string apiKey,
                global::System.Threading.CancellationToken cancellation)
            {
                // The array order queryParams, apiKey, cancellation must mirror
                // ______typeParameters7. Moving apiKey first in one and not the other would pair
                // the key with the wrong parameter slot.
                var arguments = new object[] { queryParams, apiKey, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetTradesHistoryAsync",
                    ______typeParameters7
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTrade[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same shape as the trades-history list, but with BinanceAggregatedTradesQueryParams
            /// as the first type, so it resolves to a different interface method.
            /// </summary>
            static readonly Type[] ______typeParameters8 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceAggregatedTradesQueryParams), typeof(string), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Returns aggregated trades rather than individual trades. Apart from the query type
            /// and the result type, this method is identical to GetTradesHistoryAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceAggregatedTrade[]>> GetAggregatedTradesHistoryAsync(
                global::BinanceAPI.QueryParams.BinanceAggregatedTradesQueryParams queryParams,
                string apiKey,
                global::System.Threading.CancellationToken cancellation)
            {
                // Three arguments, matching the three-entry Type list. apiKey is forwarded even if
                // it is null or empty.
                var arguments = new object[] { queryParams, apiKey, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAggregatedTradesHistoryAsync",
                    ______typeParameters8
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceAggregatedTrade[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Type list for GetOpenInterestHistoryAsync: its own query-parameter type followed by
            /// the token.
            /// </summary>
            static readonly Type[] ______typeParameters9 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOpenInterestHistoryQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Forwards a BinanceOpenInterestHistoryQueryParams object. Any range or period fields
            /// inside it are passed through without checking.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceOpenInterestStatistics[]>> GetOpenInterestHistoryAsync(
                global::BinanceAPI.QueryParams.BinanceOpenInterestHistoryQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetOpenInterestHistoryAsync",
                    ______typeParameters9
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceOpenInterestStatistics[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Type list for GetFundingRateHistoryAsync. BinanceFundingRateHistoryQueryParams must
            /// be the exact declared parameter type in the interface.
            /// </summary>
            static readonly Type[] ______typeParameters10 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceFundingRateHistoryQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Returns an array of BinanceFundingRate. Whether the request is narrowed to one
            /// symbol depends on what the query object carries.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceFundingRate[]>> GetFundingRateHistoryAsync(
                global::BinanceAPI.QueryParams.BinanceFundingRateHistoryQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetFundingRateHistoryAsync",
                    ______typeParameters10
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceFundingRate[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Token-only list. It is the last entry, ______typeParameters11, for this class; the
            /// numbering continues per class, not across the file.
            /// </summary>
            static readonly Type[] ______typeParameters11 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Takes no symbol, so the request covers whatever the interface declaration fixes. The
            /// result is an array of BinancePremiumIndex.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinancePremiumIndex[]>> GetPremiumIndicesAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetPremiumIndicesAsync",
                    ______typeParameters11
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinancePremiumIndex[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Implements IBinanceCoinMFuturesTradingApi with the same forwarding steps as the
        /// market-data class. Most methods take one query-parameter object plus the token; the
        /// listen-key methods take a plain string key instead. Several methods share an identical
        /// Type list, so for those the name string alone decides which endpoint is called.
        /// </summary>
        [ExcludeFromCodeCoverage]
        [DebuggerNonUserCode]
        [global::BinanceAPIRefitInternalGenerated.Preserve]
        [Obfuscation(Exclude = true)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        class BinanceAPIIBinanceCoinMFuturesTradingApi : global::BinanceAPI.IBinanceCoinMFuturesTradingApi
        {
            /// <summary>
            /// Same constructor contract as the other implementations: Refit supplies the client
            /// and builder, and nothing here checks them for null.
            /// </summary>
            public BinanceAPIIBinanceCoinMFuturesTradingApi(HttpClient client, IRequestBuilder requestBuilder)
            {
                this.requestBuilder = requestBuilder;

                Client = client;
            }

            /// <summary>
            /// Client used by every trading call on this instance. Any authentication headers set
            /// on it by its creator go out with each request.
            /// </summary>
            public HttpClient Client { get; }
            /// <summary>
            /// Builder that resolves trading method names. It is not shared with the market-data
            /// class instance unless the creator passes the same object to both.
            /// </summary>
            readonly IRequestBuilder requestBuilder;
            /// <summary>
            /// { BinanceQueryParams, CancellationToken }. The same list appears later for
            /// GetPositionsAsync, GetLeverageInfoAsync and GetPositionModeAsync, so the method-name
            /// string is what separates those four lookups.
            /// </summary>
            static readonly Type[] ______typeParameters = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Fetches account information using the base BinanceQueryParams type. The interface
            /// must declare exactly that type, not a subclass, for the signature lookup to match.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountInformation>> GetAccountInformationAsync(
                global::BinanceAPI.QueryParams.BinanceQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAccountInformationAsync",
                    ______typeParameters
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountInformation>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Type list for GetUserRebatesInfoAsync, with its own dedicated query type followed by
            /// the token.
            /// </summary>
            static readonly Type[] ______typeParameters0 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceUserRebatesInfoQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Forwards a BinanceUserRebatesInfoQueryParams object unchanged and returns the single
            /// BinanceUserRebatesInfo result wrapped in ApiResponse.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceUserRebatesInfo>> GetUserRebatesInfoAsync(
                global::BinanceAPI.QueryParams.BinanceUserRebatesInfoQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetUserRebatesInfoAsync",
                    ______typeParameters0
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceUserRebatesInfo>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Token-only list. CreateListenKeyAsync takes no other input, so any authentication
            /// comes from the client or the interface attributes.
            /// </summary>
            static readonly Type[] ______typeParameters1 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Returns a BinanceListenKey. The key's string can then be passed to
            /// PingListenKeyAsync and CloseListenKeyAsync, which take it as a plain string.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceListenKey>> CreateListenKeyAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CreateListenKeyAsync",
                    ______typeParameters1
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceListenKey>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// { string, CancellationToken }: the string is listenKey. CloseListenKeyAsync uses an
            /// identical list, so only the name string distinguishes the two lookups.
            /// </summary>
            static readonly Type[] ______typeParameters2 = new Type[] { typeof(string), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// The result type is object because the interface declares ApiResponse&lt;object&gt;.
            /// Callers should read the status from the wrapper rather than rely on content.
            /// </summary>
            public async Task<ApiResponse<object>> PingListenKeyAsync(
                string listenKey,
                global::System.Threading.CancellationToken cancellation)
            {
                // listenKey is forwarded as given. A null or expired key is not caught here and
                // goes to the request function unchanged.
                var arguments = new object[] { listenKey, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "PingListenKeyAsync",
                    ______typeParameters2
                );

                return await ((Task<ApiResponse<object>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same { string, CancellationToken } list as ______typeParameters2. Pointing this
            /// method at the wrong name string would ping the key instead of closing it.
            /// </summary>
            static readonly Type[] ______typeParameters3 = new Type[] { typeof(string), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Mirrors PingListenKeyAsync in every respect except the interface method it resolves
            /// to.
            /// </summary>
            public async Task<ApiResponse<object>> CloseListenKeyAsync(
                string listenKey,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { listenKey, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CloseListenKeyAsync",
                    ______typeParameters3
                );

                return await ((Task<ApiResponse<object>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// { BinanceOpenOrdersQueryParams, CancellationToken }. GetCurrentOpenAlgoOrdersAsync
            /// further down uses the same list, so the name string is the only thing telling the
            /// two apart.
            /// </summary>
            static readonly Type[] ______typeParameters4 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOpenOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Returns an array of BinanceOrder. Whether all symbols or one symbol is covered
            /// depends on what the query object carries.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>> GetCurrentOpenOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceOpenOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetCurrentOpenOrdersAsync",
                    ______typeParameters4
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// { BinanceOrdersQueryParams, CancellationToken }, a different type from the
            /// open-orders query above. GetAllAlgoOrdersAsync shares this list.
            /// </summary>
            static readonly Type[] ______typeParameters5 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Fetches order history as an array of BinanceOrder. Any paging or time-range fields
            /// come from the query object and are not interpreted here.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>> GetAllOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAllOrdersAsync",
                    ______typeParameters5
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// BinanceNewOrderQueryParams list, also used by NewAlgoOrderAsync. If this method is
            /// copied to make a new one and the name string is left unchanged, it will place an
            /// order through the wrong endpoint.
            /// </summary>
            static readonly Type[] ______typeParameters6 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceNewOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Places an order by forwarding the query object. This method validates nothing;
            /// price, quantity and side all go out exactly as set by the caller.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> NewOrderAsync(
                global::BinanceAPI.QueryParams.BinanceNewOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                // The same BinanceNewOrderQueryParams instance can be reused by the caller after
                // this call, but this method neither copies nor clears it.
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "NewOrderAsync",
                    ______typeParameters6
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// BinanceOrderQueryParams list, shared with QueryAlgoOrderAsync.
            /// </summary>
            static readonly Type[] ______typeParameters7 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Looks up a single order and returns one BinanceOrder rather than an array.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> QueryOrderAsync(
                global::BinanceAPI.QueryParams.BinanceOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "QueryOrderAsync",
                    ______typeParameters7
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// BinancePlaceMultipleOrdersQueryParams list, which no other method in this class
            /// uses.
            /// </summary>
            static readonly Type[] ______typeParameters8 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinancePlaceMultipleOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Returns an array of BinanceOrder, one entry per submitted order as the server
            /// reports them. How the batch is packed into the request is set by the interface, not
            /// here.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>> PlaceMultipleOrdersAsync(
                global::BinanceAPI.QueryParams.BinancePlaceMultipleOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "PlaceMultipleOrdersAsync",
                    ______typeParameters8
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// BinanceCancelOrderQueryParams list, also used by CancelAlgoOrderAsync.
            /// </summary>
            static readonly Type[] ______typeParameters9 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels one order and returns the resulting BinanceOrder. The request function
            /// decides which identifier fields on the query object are sent.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> CancelOrderAsync(
                global::BinanceAPI.QueryParams.BinanceCancelOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelOrderAsync",
                    ______typeParameters9
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// BinanceCancelOrdersQueryParams (plural). Note the difference from
            /// BinanceCancelOrderQueryParams above: one letter in the type name selects a different
            /// interface method.
            /// </summary>
            static readonly Type[] ______typeParameters10 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Result is BinanceCancelAllOrdersResult rather than an order array, the same result
            /// type the cancel-all methods use.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>> CancelOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceCancelOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelOrdersAsync",
                    ______typeParameters10
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// BinanceCancelAllOrdersOnSymbolQueryParams list, shared with
            /// CancelAllAlgoOrdersAsync.
            /// </summary>
            static readonly Type[] ______typeParameters11 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelAllOrdersOnSymbolQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels all open orders on the symbol named in the query object. Nothing here checks
            /// that the symbol is set.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>> CancelAllOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceCancelAllOrdersOnSymbolQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelAllOrdersAsync",
                    ______typeParameters11
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Identical contents to ______typeParameters4. Keep the string
            /// "GetCurrentOpenAlgoOrdersAsync" exact, or this call resolves to the non-algo
            /// endpoint or to no method at all.
            /// </summary>
            static readonly Type[] ______typeParameters12 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOpenOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Algo counterpart of GetCurrentOpenOrdersAsync. It has the same argument type and
            /// result type; only the resolved interface method differs.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>> GetCurrentOpenAlgoOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceOpenOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetCurrentOpenAlgoOrdersAsync",
                    ______typeParameters12
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same list as ______typeParameters5, so only the name string separates this lookup
            /// from GetAllOrdersAsync.
            /// </summary>
            static readonly Type[] ______typeParameters13 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Algo order history, returned as an array of BinanceOrder.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>> GetAllAlgoOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAllAlgoOrdersAsync",
                    ______typeParameters13
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same contents as ______typeParameters6, used for the algo variant of order
            /// placement.
            /// </summary>
            static readonly Type[] ______typeParameters14 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceNewOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Places an algo order from a BinanceNewOrderQueryParams object. This is the same
            /// argument type used for regular orders, so the caller must fill whichever fields the
            /// algo endpoint expects.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> NewAlgoOrderAsync(
                global::BinanceAPI.QueryParams.BinanceNewOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "NewAlgoOrderAsync",
                    ______typeParameters14
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same as ______typeParameters7; the name string selects QueryAlgoOrderAsync.
            /// </summary>
            static readonly Type[] ______typeParameters15 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Queries one algo order and returns a single BinanceOrder.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> QueryAlgoOrderAsync(
                global::BinanceAPI.QueryParams.BinanceOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "QueryAlgoOrderAsync",
                    ______typeParameters15
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same as ______typeParameters9, the single-cancel list.
            /// </summary>
            static readonly Type[] ______typeParameters16 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels one algo order. The argument type and result type are shared with
            /// CancelOrderAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> CancelAlgoOrderAsync(
                global::BinanceAPI.QueryParams.BinanceCancelOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelAlgoOrderAsync",
                    ______typeParameters16
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same as ______typeParameters11, the cancel-all-on-symbol list.
            /// </summary>
            static readonly Type[] ______typeParameters17 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelAllOrdersOnSymbolQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels all algo orders on the symbol in the query object and returns
            /// BinanceCancelAllOrdersResult.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>> CancelAllAlgoOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceCancelAllOrdersOnSymbolQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelAllAlgoOrdersAsync",
                    ______typeParameters17
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// BinanceAccountTradesQueryParams list for the account-trade lookup.
            /// </summary>
            static readonly Type[] ______typeParameters18 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceAccountTradesQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Returns an array of BinanceAccountTrade built from the response; the query object's
            /// fields are forwarded without checks.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountTrade[]>> GetAccountTradesAsync(
                global::BinanceAPI.QueryParams.BinanceAccountTradesQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAccountTradesAsync",
                    ______typeParameters18
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountTrade[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Third use in this class of { BinanceQueryParams, CancellationToken }.
            /// </summary>
            static readonly Type[] ______typeParameters19 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Returns the account's positions as an array of BinancePosition.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinancePosition[]>> GetPositionsAsync(
                global::BinanceAPI.QueryParams.BinanceQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetPositionsAsync",
                    ______typeParameters19
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinancePosition[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Fourth use of the base-query list; the name string routes it to
            /// GetLeverageInfoAsync.
            /// </summary>
            static readonly Type[] ______typeParameters20 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Returns an array of BinanceLeverageInfo. Any symbol filter comes only from the base
            /// query object.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceLeverageInfo[]>> GetLeverageInfoAsync(
                global::BinanceAPI.QueryParams.BinanceQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetLeverageInfoAsync",
                    ______typeParameters20
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceLeverageInfo[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Fifth use of the base-query list in this class.
            /// </summary>
            static readonly Type[] ______typeParameters21 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Reads the current position mode as a single BinancePositionMode.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinancePositionMode>> GetPositionModeAsync(
                global::BinanceAPI.QueryParams.BinanceQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetPositionModeAsync",
                    ______typeParameters21
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinancePositionMode>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// BinanceChangePositionModeQueryParams list for the write counterpart of
            /// GetPositionModeAsync.
            /// </summary>
            static readonly Type[] ______typeParameters22 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceChangePositionModeQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Changes the position mode and returns a generic BinanceResult. Callers should check
            /// the wrapper's status as well as the result's content.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceResult>> ChangePositionModeAsync(
                global::BinanceAPI.QueryParams.BinanceChangePositionModeQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "ChangePositionModeAsync",
                    ______typeParameters22
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceResult>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// BinanceIncomeHistoryQueryParams list. The paired name string is "GetIncomeHistory",
            /// without the Async suffix, and it must stay that way while the interface method keeps
            /// that name.
            /// </summary>
            static readonly Type[] ______typeParameters23 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceIncomeHistoryQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// The method name has no Async suffix although it returns a Task. The lookup string on
            /// the next lines copies this name exactly.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceIncome[]>> GetIncomeHistory(
                global::BinanceAPI.QueryParams.BinanceIncomeHistoryQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetIncomeHistory",
                    ______typeParameters23
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceIncome[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// BinanceChangeLeverageQueryParams list.
            /// </summary>
            static readonly Type[] ______typeParameters24 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceChangeLeverageQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Changes leverage and returns a BinanceLeverage. The requested leverage value is
            /// forwarded as set on the query object.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceLeverage>> ChangeLeverageAsync(
                global::BinanceAPI.QueryParams.BinanceChangeLeverageQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "ChangeLeverageAsync",
                    ______typeParameters24
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceLeverage>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// BinanceChangeMarginTypeQueryParams list, the last lookup list in this class.
            /// </summary>
            static readonly Type[] ______typeParameters25 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceChangeMarginTypeQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Changes the margin type and returns a generic BinanceResult, like
            /// ChangePositionModeAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceResult>> ChangeMarginTypeAsync(
                global::BinanceAPI.QueryParams.BinanceChangeMarginTypeQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "ChangeMarginTypeAsync",
                    ______typeParameters25
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceResult>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Implements both IBinanceMarginMarketDataApi and IBinanceSpotMarketDataApi.
        /// GetAllCrossMarginPairsAsync is public, while every spot method is an explicit interface
        /// implementation. The lookup strings still use the bare method names.
        /// </summary>
        [ExcludeFromCodeCoverage]
        [DebuggerNonUserCode]
        [global::BinanceAPIRefitInternalGenerated.Preserve]
        [Obfuscation(Exclude = true)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        class BinanceAPIIBinanceMarginMarketDataApi : global::BinanceAPI.IBinanceMarginMarketDataApi, global::BinanceAPI.IBinanceSpotMarketDataApi
        {
            /// <summary>
            /// Same constructor contract as the other classes. One client and builder serve both
            /// interfaces this class implements.
            /// </summary>
            public BinanceAPIIBinanceMarginMarketDataApi(HttpClient client, IRequestBuilder requestBuilder)
            {
                this.requestBuilder = requestBuilder;

                Client = client;
            }

            public HttpClient Client { get; }
            readonly IRequestBuilder requestBuilder;
            /// <summary>
            /// { string, CancellationToken }, where the string is apiKey. This is the only public
            /// method of the class.
            /// </summary>
            static readonly Type[] ______typeParameters = new Type[] { typeof(string), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Forwards apiKey and returns an array of BinanceCrossMarginPair. How the key is
            /// attached to the request is set by the interface declaration.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceCrossMarginPair[]>> GetAllCrossMarginPairsAsync(
                string apiKey,
                global::System.Threading.CancellationToken cancellation)
            {
                // apiKey is forwarded even when null or empty; nothing here checks it.
                var arguments = new object[] { apiKey, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAllCrossMarginPairsAsync",
                    ______typeParameters
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceCrossMarginPair[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Token-only list for the explicit TestConnectivityAsync below.
            /// </summary>
            static readonly Type[] ______typeParameters0 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Explicit implementation: it has no access modifier and can be called only through an
            /// IBinanceSpotMarketDataApi reference, not through the class type. The lookup string
            /// is the plain name, without the interface prefix.
            /// </summary>
            async Task<ApiResponse<object>> global::BinanceAPI.IBinanceSpotMarketDataApi.TestConnectivityAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "TestConnectivityAsync",
                    ______typeParameters0
                );

                return await ((Task<ApiResponse<object>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            static readonly Type[] ______typeParameters1 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Explicit spot implementation. Its lookup and cast are the same as the public
            /// GetExchangeInfoAsync in the spot class further down.
            /// </summary>
            async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceExchangeInfo>> global::BinanceAPI.IBinanceSpotMarketDataApi.GetExchangeInfoAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetExchangeInfoAsync",
                    ______typeParameters1
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceExchangeInfo>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// { string, int, CancellationToken }, matching the spot interface's GetOrderBookAsync
            /// signature.
            /// </summary>
            static readonly Type[] ______typeParameters2 = new Type[] { typeof(string), typeof(int), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Explicit spot order-book call. Example: passing symbol "BTCUSDT" and limit 5 yields
            /// arguments { "BTCUSDT", boxed 5, token }.
            /// </summary>
            async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceOrderBook>> global::BinanceAPI.IBinanceSpotMarketDataApi.GetOrderBookAsync(
                string symbol,
                int limit,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { symbol, limit, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetOrderBookAsync",
                    ______typeParameters2
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceOrderBook>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Five-entry list. It must match the spot interface's candlestick signature: two
            /// strings, two longs, then the token.
            /// </summary>
            static readonly Type[] ______typeParameters3 = new Type[] { typeof(string), typeof(string), typeof(long), typeof(long), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Explicit spot candlestick call. The arguments are forwarded without any range or
            /// interval checks.
            /// </summary>
            async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceBar[]>> global::BinanceAPI.IBinanceSpotMarketDataApi.GetCandlestickDataAsync(
                string symbol,
                string interval,
                long start,
                long end,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { symbol, interval, start, end, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetCandlestickDataAsync",
                    ______typeParameters3
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceBar[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Token-only list for the explicit price-ticker call.
            /// </summary>
            static readonly Type[] ______typeParameters4 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Explicit spot price tickers, returned as an array of BinanceSymbolPriceTicker.
            /// </summary>
            async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceSymbolPriceTicker[]>> global::BinanceAPI.IBinanceSpotMarketDataApi.GetPriceTickersAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetPriceTickersAsync",
                    ______typeParameters4
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceSymbolPriceTicker[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Token-only list for the explicit tickers call.
            /// </summary>
            static readonly Type[] ______typeParameters5 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Explicit spot tickers, returned as an array of BinanceTicker.
            /// </summary>
            async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTicker[]>> global::BinanceAPI.IBinanceSpotMarketDataApi.GetTickersAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetTickersAsync",
                    ______typeParameters5
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTicker[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Token-only list for the explicit book-ticker call.
            /// </summary>
            static readonly Type[] ______typeParameters6 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Explicit spot book tickers, returned as an array of BinanceOrderBookTicker.
            /// </summary>
            async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceOrderBookTicker[]>> global::BinanceAPI.IBinanceSpotMarketDataApi.GetBookTickersAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetBookTickersAsync",
                    ______typeParameters6
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceOrderBookTicker[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// { BinanceTradesQueryParams, CancellationToken } for the explicit recent-trades call.
            /// </summary>
            static readonly Type[] ______typeParameters7 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceTradesQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Explicit spot recent trades. The query object is forwarded by reference and not
            /// checked.
            /// </summary>
            async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTrade[]>> global::BinanceAPI.IBinanceSpotMarketDataApi.GetRecentTradesAsync(
                global::BinanceAPI.QueryParams.BinanceTradesQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetRecentTradesAsync",
                    ______typeParameters7
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTrade[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Three-entry list with apiKey as the middle string, for the explicit trades-history
            /// call.
            /// </summary>
            static readonly Type[] ______typeParameters8 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceTradesQueryParams), typeof(string), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Explicit spot trades history. The argument order queryParams, apiKey, token must
            /// match ______typeParameters8.
            /// </summary>
            async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTrade[]>> global::BinanceAPI.IBinanceSpotMarketDataApi.GetTradesHistoryAsync(
                global::BinanceAPI.QueryParams.BinanceTradesQueryParams queryParams,
                string apiKey,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, apiKey, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetTradesHistoryAsync",
                    ______typeParameters8
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTrade[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Aggregated-trades list for the last explicit spot method in this class.
            /// </summary>
            static readonly Type[] ______typeParameters9 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceAggregatedTradesQueryParams), typeof(string), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Explicit spot aggregated-trade history. It uses the same forwarding steps as the
            /// public version in the spot market-data class.
            /// </summary>
            async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceAggregatedTrade[]>> global::BinanceAPI.IBinanceSpotMarketDataApi.GetAggregatedTradesHistoryAsync(
                global::BinanceAPI.QueryParams.BinanceAggregatedTradesQueryParams queryParams,
                string apiKey,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, apiKey, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAggregatedTradesHistoryAsync",
                    ______typeParameters9
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceAggregatedTrade[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Implements IBinanceMarginTradingApi. It adds two CreateListenTokenAsync overloads, which
        /// show why the Type arrays matter: same name, different lists, different interface
        /// methods. It also covers deposit and withdraw history, isolated-margin queries, and
        /// borrow and repay calls.
        /// </summary>
        [ExcludeFromCodeCoverage]
        [DebuggerNonUserCode]
        [global::BinanceAPIRefitInternalGenerated.Preserve]
        [Obfuscation(Exclude = true)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        class BinanceAPIIBinanceMarginTradingApi : global::BinanceAPI.IBinanceMarginTradingApi
        {
            /// <summary>
            /// Same constructor contract: the client and builder are stored unchecked and shared by
            /// all methods.
            /// </summary>
            public BinanceAPIIBinanceMarginTradingApi(HttpClient client, IRequestBuilder requestBuilder)
            {
                this.requestBuilder = requestBuilder;

                Client = client;
            }

            public HttpClient Client { get; }
            readonly IRequestBuilder requestBuilder;
            /// <summary>
            /// Base-query list for margin account information.
            /// GetIsolatedMarginAccountInformationAsync and GetAllIsolatedMarginSymbolsAsync reuse
            /// these contents.
            /// </summary>
            static readonly Type[] ______typeParameters = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Margin account information as a single BinanceAccountInformation, the same model
            /// type the futures and spot classes return.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountInformation>> GetAccountInformationAsync(
                global::BinanceAPI.QueryParams.BinanceQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAccountInformationAsync",
                    ______typeParameters
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountInformation>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Rebates query list, the same contents as in the futures trading classes.
            /// </summary>
            static readonly Type[] ______typeParameters0 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceUserRebatesInfoQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Returns BinanceUserRebatesInfo for the margin interface.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceUserRebatesInfo>> GetUserRebatesInfoAsync(
                global::BinanceAPI.QueryParams.BinanceUserRebatesInfoQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetUserRebatesInfoAsync",
                    ______typeParameters0
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceUserRebatesInfo>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// First CreateListenTokenAsync overload: the Type list is only { CancellationToken }.
            /// This array is what makes the lookup pick the parameterless overload rather than the
            /// (string, bool) one.
            /// </summary>
            static readonly Type[] ______typeParameters1 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Overload without a symbol. It shares its name with the next method, so the string
            /// alone cannot tell them apart.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceListenToken>> CreateListenTokenAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CreateListenTokenAsync",
                    ______typeParameters1
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceListenToken>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// { string, bool, CancellationToken } selects the second CreateListenTokenAsync
            /// overload. Example: for symbol "BTCUSDT" with isIsolated true, this list matches,
            /// while ______typeParameters1 does not.
            /// </summary>
            static readonly Type[] ______typeParameters2 = new Type[] { typeof(string), typeof(bool), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Overload that takes a symbol and an isolated flag. It returns the same
            /// BinanceListenToken type as the overload without arguments.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceListenToken>> CreateListenTokenAsync(
                string symbol,
                bool isIsolated,
                global::System.Threading.CancellationToken cancellation)
            {
                // isIsolated is boxed as a bool. Both symbol and flag are forwarded unchanged, and
                // a null symbol is not caught here.
                var arguments = new object[] { symbol, isIsolated, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CreateListenTokenAsync",
                    ______typeParameters2
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceListenToken>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Open-orders query list for margin.
            /// </summary>
            static readonly Type[] ______typeParameters3 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOpenOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Margin open orders, returned as an array of BinanceOrder.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>> GetCurrentOpenOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceOpenOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetCurrentOpenOrdersAsync",
                    ______typeParameters3
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Order-history list for margin.
            /// </summary>
            static readonly Type[] ______typeParameters4 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Margin order history; the paging fields in the query object pass through untouched.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>> GetAllOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAllOrdersAsync",
                    ______typeParameters4
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// New-order list, the same query type the futures classes use.
            /// </summary>
            static readonly Type[] ______typeParameters5 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceNewOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Places a margin order. No validation happens in this method.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> NewOrderAsync(
                global::BinanceAPI.QueryParams.BinanceNewOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "NewOrderAsync",
                    ______typeParameters5
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// BinanceNewOCOQueryParams list; this is the only OCO placement in this class.
            /// </summary>
            static readonly Type[] ______typeParameters6 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceNewOCOQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Places an OCO order and returns a BinanceOCO rather than a BinanceOrder, so the
            /// result type differs from NewOrderAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOCO>> NewOcoAsync(
                global::BinanceAPI.QueryParams.BinanceNewOCOQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "NewOcoAsync",
                    ______typeParameters6
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOCO>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Single-order query list.
            /// </summary>
            static readonly Type[] ______typeParameters7 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Queries one margin order.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> QueryOrderAsync(
                global::BinanceAPI.QueryParams.BinanceOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "QueryOrderAsync",
                    ______typeParameters7
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Single-cancel list.
            /// </summary>
            static readonly Type[] ______typeParameters8 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels one margin order and returns the cancelled BinanceOrder.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> CancelOrderAsync(
                global::BinanceAPI.QueryParams.BinanceCancelOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelOrderAsync",
                    ______typeParameters8
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Cancel-all-on-symbol list.
            /// </summary>
            static readonly Type[] ______typeParameters9 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelAllOrdersOnSymbolQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels all margin orders on the symbol given in the query object.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>> CancelAllOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceCancelAllOrdersOnSymbolQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelAllOrdersAsync",
                    ______typeParameters9
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Account-trades list.
            /// </summary>
            static readonly Type[] ______typeParameters10 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceAccountTradesQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Margin account trades, returned as an array of BinanceAccountTrade.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountTrade[]>> GetAccountTradesAsync(
                global::BinanceAPI.QueryParams.BinanceAccountTradesQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAccountTradesAsync",
                    ______typeParameters10
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountTrade[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// BinanceDepositHistoryQueryParams list, also used by the spot trading class.
            /// </summary>
            static readonly Type[] ______typeParameters11 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceDepositHistoryQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Deposit history as an array of BinanceDeposit. Any time-range fields are taken from
            /// the query object.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceDeposit[]>> GetDepositHistoryAsync(
                global::BinanceAPI.QueryParams.BinanceDepositHistoryQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetDepositHistoryAsync",
                    ______typeParameters11
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceDeposit[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// BinanceWithdrawHistoryQueryParams list.
            /// </summary>
            static readonly Type[] ______typeParameters12 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceWithdrawHistoryQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Withdraw history as an array of BinanceWithdraw.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceWithdraw[]>> GetWithdrawHistoryAsync(
                global::BinanceAPI.QueryParams.BinanceWithdrawHistoryQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetWithdrawHistoryAsync",
                    ______typeParameters12
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceWithdraw[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Base-query list again; here the name string routes to the isolated-margin account
            /// lookup.
            /// </summary>
            static readonly Type[] ______typeParameters13 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Returns the distinct BinanceIsolatedMarginAccountInformation model, not
            /// BinanceAccountInformation, so the cast must name that type.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceIsolatedMarginAccountInformation>> GetIsolatedMarginAccountInformationAsync(
                global::BinanceAPI.QueryParams.BinanceQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetIsolatedMarginAccountInformationAsync",
                    ______typeParameters13
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceIsolatedMarginAccountInformation>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Base-query list, routed by name to the isolated-symbol listing.
            /// </summary>
            static readonly Type[] ______typeParameters14 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Returns an array of BinanceIsolatedMarginSymbol.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceIsolatedMarginSymbol[]>> GetAllIsolatedMarginSymbolsAsync(
                global::BinanceAPI.QueryParams.BinanceQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAllIsolatedMarginSymbolsAsync",
                    ______typeParameters14
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceIsolatedMarginSymbol[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// BinanceMaxBorrowQueryParams list.
            /// </summary>
            static readonly Type[] ______typeParameters15 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceMaxBorrowQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Returns a single BinanceMaxBorrowable for the asset set in the query object.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceMaxBorrowable>> GetMaxBorrowableAsync(
                global::BinanceAPI.QueryParams.BinanceMaxBorrowQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetMaxBorrowableAsync",
                    ______typeParameters15
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceMaxBorrowable>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// BinanceBorrowQueryParams list.
            /// </summary>
            static readonly Type[] ______typeParameters16 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceBorrowQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Borrows using the amount and asset from the query object and returns a
            /// BinanceTransaction. The amount is forwarded without checks.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceTransaction>> BorrowAsync(
                global::BinanceAPI.QueryParams.BinanceBorrowQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "BorrowAsync",
                    ______typeParameters16
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceTransaction>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// BinanceRepayQueryParams list, the last lookup list in this class.
            /// </summary>
            static readonly Type[] ______typeParameters17 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceRepayQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Repays and returns a BinanceTransaction, the same result type as BorrowAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceTransaction>> RepayAsync(
                global::BinanceAPI.QueryParams.BinanceRepayQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "RepayAsync",
                    ______typeParameters17
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceTransaction>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Implements IBinancePortfolioMarginApi, the largest interface here. Its method names
        /// carry Um, Cm or Margin prefixes, and many pairs share identical Type lists, so the name
        /// string on each lookup is the only thing separating those endpoints. The listen-key
        /// methods at the end follow the same steps as in the futures trading classes.
        /// </summary>
        [ExcludeFromCodeCoverage]
        [DebuggerNonUserCode]
        [global::BinanceAPIRefitInternalGenerated.Preserve]
        [Obfuscation(Exclude = true)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        class BinanceAPIIBinancePortfolioMarginApi : global::BinanceAPI.IBinancePortfolioMarginApi
        {
            /// <summary>
            /// Same constructor contract as the other implementations.
            /// </summary>
            public BinanceAPIIBinancePortfolioMarginApi(HttpClient client, IRequestBuilder requestBuilder)
            {
                this.requestBuilder = requestBuilder;

                Client = client;
            }

            /// <summary>
            /// One client serves every portfolio-margin endpoint on this instance.
            /// </summary>
            public HttpClient Client { get; }
            readonly IRequestBuilder requestBuilder;
            /// <summary>
            /// Rebates list. Here it is the first array, ______typeParameters, because
            /// GetUserRebatesInfoAsync is the first method of this class.
            /// </summary>
            static readonly Type[] ______typeParameters = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceUserRebatesInfoQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Returns BinanceUserRebatesInfo for the portfolio-margin interface.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceUserRebatesInfo>> GetUserRebatesInfoAsync(
                global::BinanceAPI.QueryParams.BinanceUserRebatesInfoQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetUserRebatesInfoAsync",
                    ______typeParameters
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceUserRebatesInfo>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// BinanceNewOrderQueryParams list. The next two arrays hold the same contents, so
            /// NewUmOrderAsync, NewCmOrderAsync and NewMarginOrderAsync differ only by name string.
            /// </summary>
            static readonly Type[] ______typeParameters0 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceNewOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Places an order through the interface's NewUmOrderAsync declaration. The query
            /// object is forwarded unchecked.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> NewUmOrderAsync(
                global::BinanceAPI.QueryParams.BinanceNewOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "NewUmOrderAsync",
                    ______typeParameters0
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same contents as ______typeParameters0.
            /// </summary>
            static readonly Type[] ______typeParameters1 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceNewOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Same argument and result types as NewUmOrderAsync. The string "NewCmOrderAsync"
            /// picks a different interface method.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> NewCmOrderAsync(
                global::BinanceAPI.QueryParams.BinanceNewOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "NewCmOrderAsync",
                    ______typeParameters1
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Third copy of the new-order list.
            /// </summary>
            static readonly Type[] ______typeParameters2 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceNewOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Places an order through NewMarginOrderAsync, with the same argument type as the
            /// other two order placements.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> NewMarginOrderAsync(
                global::BinanceAPI.QueryParams.BinanceNewOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "NewMarginOrderAsync",
                    ______typeParameters2
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// OCO placement list.
            /// </summary>
            static readonly Type[] ______typeParameters3 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceNewOCOQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Places an OCO order and returns a BinanceOCO.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOCO>> NewMarginOcoAsync(
                global::BinanceAPI.QueryParams.BinanceNewOCOQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "NewMarginOcoAsync",
                    ______typeParameters3
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOCO>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Borrow list.
            /// </summary>
            static readonly Type[] ______typeParameters4 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceBorrowQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Borrow call named MarginBorrowAsync. It has the same argument and result types as
            /// BorrowAsync in the margin trading class.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceTransaction>> MarginBorrowAsync(
                global::BinanceAPI.QueryParams.BinanceBorrowQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "MarginBorrowAsync",
                    ______typeParameters4
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceTransaction>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Repay list.
            /// </summary>
            static readonly Type[] ______typeParameters5 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceRepayQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Repay call; it returns a BinanceTransaction.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceTransaction>> MarginRepayAsync(
                global::BinanceAPI.QueryParams.BinanceRepayQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "MarginRepayAsync",
                    ______typeParameters5
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceTransaction>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Fourth new-order list; the name string routes it to the algo placement.
            /// </summary>
            static readonly Type[] ______typeParameters6 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceNewOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Places an order through NewUmAlgoOrderAsync, using the same query type as the plain
            /// order methods.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> NewUmAlgoOrderAsync(
                global::BinanceAPI.QueryParams.BinanceNewOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "NewUmAlgoOrderAsync",
                    ______typeParameters6
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Fifth new-order list.
            /// </summary>
            static readonly Type[] ______typeParameters7 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceNewOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Places an order through NewCmConditionalOrderAsync and returns a single
            /// BinanceOrder.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> NewCmConditionalOrderAsync(
                global::BinanceAPI.QueryParams.BinanceNewOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "NewCmConditionalOrderAsync",
                    ______typeParameters7
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Single-cancel list, shared with several cancel methods below.
            /// </summary>
            static readonly Type[] ______typeParameters8 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels one order through CancelUmOrderAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> CancelUmOrderAsync(
                global::BinanceAPI.QueryParams.BinanceCancelOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelUmOrderAsync",
                    ______typeParameters8
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Cancel-all-on-symbol list, repeated for each cancel-all method in this class.
            /// </summary>
            static readonly Type[] ______typeParameters9 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelAllOrdersOnSymbolQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels all orders on a symbol through CancelAllUmOrdersAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>> CancelAllUmOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceCancelAllOrdersOnSymbolQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelAllUmOrdersAsync",
                    ______typeParameters9
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Single-cancel list, routed by name to the algo cancel.
            /// </summary>
            static readonly Type[] ______typeParameters10 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels one order through CancelUmAlgoOrderAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> CancelUmAlgoOrderAsync(
                global::BinanceAPI.QueryParams.BinanceCancelOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelUmAlgoOrderAsync",
                    ______typeParameters10
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Cancel-all list, routed to the algo cancel-all.
            /// </summary>
            static readonly Type[] ______typeParameters11 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelAllOrdersOnSymbolQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels all orders on a symbol through CancelAllUmAlgoOrdersAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>> CancelAllUmAlgoOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceCancelAllOrdersOnSymbolQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelAllUmAlgoOrdersAsync",
                    ______typeParameters11
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Single-cancel list, routed to the conditional cancel.
            /// </summary>
            static readonly Type[] ______typeParameters12 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels one order through CancelCmConditionalOrderAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> CancelCmConditionalOrderAsync(
                global::BinanceAPI.QueryParams.BinanceCancelOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelCmConditionalOrderAsync",
                    ______typeParameters12
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Cancel-all list, routed to the conditional cancel-all.
            /// </summary>
            static readonly Type[] ______typeParameters13 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelAllOrdersOnSymbolQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels all orders on a symbol through CancelAllCmConditionalOrdersAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>> CancelAllCmConditionalOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceCancelAllOrdersOnSymbolQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelAllCmConditionalOrdersAsync",
                    ______typeParameters13
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Single-cancel list for CancelCmOrderAsync.
            /// </summary>
            static readonly Type[] ______typeParameters14 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels one order through CancelCmOrderAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> CancelCmOrderAsync(
                global::BinanceAPI.QueryParams.BinanceCancelOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelCmOrderAsync",
                    ______typeParameters14
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Cancel-all list for CancelAllCmOrdersAsync.
            /// </summary>
            static readonly Type[] ______typeParameters15 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelAllOrdersOnSymbolQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels all orders on a symbol through CancelAllCmOrdersAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>> CancelAllCmOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceCancelAllOrdersOnSymbolQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelAllCmOrdersAsync",
                    ______typeParameters15
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Single-cancel list for CancelMarginOrderAsync.
            /// </summary>
            static readonly Type[] ______typeParameters16 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels one order through CancelMarginOrderAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> CancelMarginOrderAsync(
                global::BinanceAPI.QueryParams.BinanceCancelOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelMarginOrderAsync",
                    ______typeParameters16
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Cancel-all list for CancelAllMarginOrdersAsync.
            /// </summary>
            static readonly Type[] ______typeParameters17 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelAllOrdersOnSymbolQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels all orders on a symbol through CancelAllMarginOrdersAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>> CancelAllMarginOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceCancelAllOrdersOnSymbolQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelAllMarginOrdersAsync",
                    ______typeParameters17
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// BinanceCancelOCOQueryParams list, which appears only here.
            /// </summary>
            static readonly Type[] ______typeParameters18 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelOCOQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels an OCO order and returns a BinanceOCO rather than a BinanceOrder.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOCO>> CancelMarginOcoAsync(
                global::BinanceAPI.QueryParams.BinanceCancelOCOQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelMarginOcoAsync",
                    ______typeParameters18
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOCO>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Single-order query list. The next two arrays hold the same contents.
            /// </summary>
            static readonly Type[] ______typeParameters19 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Queries one order through QueryUmOrderAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> QueryUmOrderAsync(
                global::BinanceAPI.QueryParams.BinanceOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "QueryUmOrderAsync",
                    ______typeParameters19
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same list as ______typeParameters19.
            /// </summary>
            static readonly Type[] ______typeParameters20 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Queries one order through QueryUmAlgoOrderAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> QueryUmAlgoOrderAsync(
                global::BinanceAPI.QueryParams.BinanceOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "QueryUmAlgoOrderAsync",
                    ______typeParameters20
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same list again.
            /// </summary>
            static readonly Type[] ______typeParameters21 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Queries one order through QueryCmConditionalOrderAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> QueryCmConditionalOrderAsync(
                global::BinanceAPI.QueryParams.BinanceOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "QueryCmConditionalOrderAsync",
                    ______typeParameters21
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Open-orders list. The next two arrays hold the same contents.
            /// </summary>
            static readonly Type[] ______typeParameters22 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOpenOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Open orders through GetCurrentUmOpenOrdersAsync, returned as an array.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>> GetCurrentUmOpenOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceOpenOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetCurrentUmOpenOrdersAsync",
                    ______typeParameters22
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same list as ______typeParameters22.
            /// </summary>
            static readonly Type[] ______typeParameters23 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOpenOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Open orders through GetCurrentUmOpenAlgoOrdersAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>> GetCurrentUmOpenAlgoOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceOpenOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetCurrentUmOpenAlgoOrdersAsync",
                    ______typeParameters23
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same open-orders list.
            /// </summary>
            static readonly Type[] ______typeParameters24 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOpenOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Open orders through GetCurrentCmConditionalOpenOrdersAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>> GetCurrentCmConditionalOpenOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceOpenOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetCurrentCmConditionalOpenOrdersAsync",
                    ______typeParameters24
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Order-history list. The next two arrays hold the same contents.
            /// </summary>
            static readonly Type[] ______typeParameters25 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Order history through GetAllUmOrdersAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>> GetAllUmOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAllUmOrdersAsync",
                    ______typeParameters25
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same list as ______typeParameters25.
            /// </summary>
            static readonly Type[] ______typeParameters26 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Order history through GetAllUmAlgoOrdersAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>> GetAllUmAlgoOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAllUmAlgoOrdersAsync",
                    ______typeParameters26
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same order-history list.
            /// </summary>
            static readonly Type[] ______typeParameters27 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Order history through GetAllCmConditionalOrdersAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>> GetAllCmConditionalOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAllCmConditionalOrdersAsync",
                    ______typeParameters27
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Single-order query list for QueryCmOrderAsync.
            /// </summary>
            static readonly Type[] ______typeParameters28 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Queries one order through QueryCmOrderAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> QueryCmOrderAsync(
                global::BinanceAPI.QueryParams.BinanceOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "QueryCmOrderAsync",
                    ______typeParameters28
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Open-orders list for GetCurrentCmOpenOrdersAsync.
            /// </summary>
            static readonly Type[] ______typeParameters29 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOpenOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Open orders through GetCurrentCmOpenOrdersAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>> GetCurrentCmOpenOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceOpenOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetCurrentCmOpenOrdersAsync",
                    ______typeParameters29
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Order-history list for GetAllCmOrdersAsync.
            /// </summary>
            static readonly Type[] ______typeParameters30 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Order history through GetAllCmOrdersAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>> GetAllCmOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAllCmOrdersAsync",
                    ______typeParameters30
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Base-query list. Many later arrays repeat it, so each of those lookups relies
            /// entirely on its name string.
            /// </summary>
            static readonly Type[] ______typeParameters31 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Returns an array of BinanceAccountBalance, a model no other class in this file
            /// returns.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountBalance[]>> GetBalancesAsync(
                global::BinanceAPI.QueryParams.BinanceQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetBalancesAsync",
                    ______typeParameters31
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountBalance[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Base-query list for plain account information.
            /// </summary>
            static readonly Type[] ______typeParameters32 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Account information through GetAccountInformationAsync. The same name exists on
            /// other interfaces, but this builder resolves it for the portfolio-margin one.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountInformation>> GetAccountInformationAsync(
                global::BinanceAPI.QueryParams.BinanceQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAccountInformationAsync",
                    ______typeParameters32
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountInformation>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Base-query list for GetUmAccountInformationAsync.
            /// </summary>
            static readonly Type[] ______typeParameters33 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Account information through GetUmAccountInformationAsync. It returns the same
            /// BinanceAccountInformation model.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountInformation>> GetUmAccountInformationAsync(
                global::BinanceAPI.QueryParams.BinanceQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetUmAccountInformationAsync",
                    ______typeParameters33
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountInformation>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Base-query list for GetCmAccountInformationAsync.
            /// </summary>
            static readonly Type[] ______typeParameters34 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Account information through GetCmAccountInformationAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountInformation>> GetCmAccountInformationAsync(
                global::BinanceAPI.QueryParams.BinanceQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetCmAccountInformationAsync",
                    ______typeParameters34
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountInformation>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Max-borrow list.
            /// </summary>
            static readonly Type[] ______typeParameters35 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceMaxBorrowQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Returns a BinanceMaxBorrowable for the asset in the query object.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceMaxBorrowable>> GetMaxBorrowableAsync(
                global::BinanceAPI.QueryParams.BinanceMaxBorrowQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetMaxBorrowableAsync",
                    ______typeParameters35
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceMaxBorrowable>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Base-query list for GetUmPositionsAsync.
            /// </summary>
            static readonly Type[] ______typeParameters36 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Positions through GetUmPositionsAsync, returned as an array of BinancePosition.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinancePosition[]>> GetUmPositionsAsync(
                global::BinanceAPI.QueryParams.BinanceQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetUmPositionsAsync",
                    ______typeParameters36
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinancePosition[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Base-query list for GetCmPositionsAsync.
            /// </summary>
            static readonly Type[] ______typeParameters37 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Positions through GetCmPositionsAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinancePosition[]>> GetCmPositionsAsync(
                global::BinanceAPI.QueryParams.BinanceQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetCmPositionsAsync",
                    ______typeParameters37
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinancePosition[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Change-leverage list, shared with ChangeCmLeverageAsync.
            /// </summary>
            static readonly Type[] ______typeParameters38 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceChangeLeverageQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Changes leverage through ChangeUmLeverageAsync and returns a BinanceLeverage.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceLeverage>> ChangeUmLeverageAsync(
                global::BinanceAPI.QueryParams.BinanceChangeLeverageQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "ChangeUmLeverageAsync",
                    ______typeParameters38
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceLeverage>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same list as ______typeParameters38.
            /// </summary>
            static readonly Type[] ______typeParameters39 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceChangeLeverageQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Changes leverage through ChangeCmLeverageAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceLeverage>> ChangeCmLeverageAsync(
                global::BinanceAPI.QueryParams.BinanceChangeLeverageQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "ChangeCmLeverageAsync",
                    ______typeParameters39
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceLeverage>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Change-position-mode list, shared with ChangeCmPositionModeAsync.
            /// </summary>
            static readonly Type[] ______typeParameters40 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceChangePositionModeQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Changes the position mode through ChangeUmPositionModeAsync and returns a
            /// BinanceResult.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceResult>> ChangeUmPositionModeAsync(
                global::BinanceAPI.QueryParams.BinanceChangePositionModeQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "ChangeUmPositionModeAsync",
                    ______typeParameters40
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceResult>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same list as ______typeParameters40.
            /// </summary>
            static readonly Type[] ______typeParameters41 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceChangePositionModeQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Changes the position mode through ChangeCmPositionModeAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceResult>> ChangeCmPositionModeAsync(
                global::BinanceAPI.QueryParams.BinanceChangePositionModeQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "ChangeCmPositionModeAsync",
                    ______typeParameters41
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceResult>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Base-query list for GetUmPositionModeAsync.
            /// </summary>
            static readonly Type[] ______typeParameters42 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Reads the position mode through GetUmPositionModeAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinancePositionMode>> GetUmPositionModeAsync(
                global::BinanceAPI.QueryParams.BinanceQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetUmPositionModeAsync",
                    ______typeParameters42
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinancePositionMode>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Base-query list for GetCmPositionModeAsync.
            /// </summary>
            static readonly Type[] ______typeParameters43 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Reads the position mode through GetCmPositionModeAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinancePositionMode>> GetCmPositionModeAsync(
                global::BinanceAPI.QueryParams.BinanceQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetCmPositionModeAsync",
                    ______typeParameters43
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinancePositionMode>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Account-trades list, shared with GetCmAccountTradesAsync.
            /// </summary>
            static readonly Type[] ______typeParameters44 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceAccountTradesQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Account trades through GetUmAccountTradesAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountTrade[]>> GetUmAccountTradesAsync(
                global::BinanceAPI.QueryParams.BinanceAccountTradesQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetUmAccountTradesAsync",
                    ______typeParameters44
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountTrade[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same list as ______typeParameters44.
            /// </summary>
            static readonly Type[] ______typeParameters45 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceAccountTradesQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Account trades through GetCmAccountTradesAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountTrade[]>> GetCmAccountTradesAsync(
                global::BinanceAPI.QueryParams.BinanceAccountTradesQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetCmAccountTradesAsync",
                    ______typeParameters45
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountTrade[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Base-query list for GetUmLeverageInfoAsync.
            /// </summary>
            static readonly Type[] ______typeParameters46 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Leverage info through GetUmLeverageInfoAsync, returned as an array.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceLeverageInfo[]>> GetUmLeverageInfoAsync(
                global::BinanceAPI.QueryParams.BinanceQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetUmLeverageInfoAsync",
                    ______typeParameters46
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceLeverageInfo[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Base-query list for GetCmLeverageInfoAsync.
            /// </summary>
            static readonly Type[] ______typeParameters47 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Leverage info through GetCmLeverageInfoAsync.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceLeverageInfo[]>> GetCmLeverageInfoAsync(
                global::BinanceAPI.QueryParams.BinanceQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetCmLeverageInfoAsync",
                    ______typeParameters47
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceLeverageInfo[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// BinanceSymbolConfigurationQueryParams list.
            /// </summary>
            static readonly Type[] ______typeParameters48 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceSymbolConfigurationQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Symbol configuration through GetUmSymbolsConfigurationAsync, returned as an array of
            /// BinanceSymbolConfiguration.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceSymbolConfiguration[]>> GetUmSymbolsConfigurationAsync(
                global::BinanceAPI.QueryParams.BinanceSymbolConfigurationQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetUmSymbolsConfigurationAsync",
                    ______typeParameters48
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceSymbolConfiguration[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Income-history list, shared with GetCmIncomeHistory.
            /// </summary>
            static readonly Type[] ______typeParameters49 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceIncomeHistoryQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Income history through GetUmIncomeHistory. It has no Async suffix, and the lookup
            /// string matches that exactly.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceIncome[]>> GetUmIncomeHistory(
                global::BinanceAPI.QueryParams.BinanceIncomeHistoryQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetUmIncomeHistory",
                    ______typeParameters49
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceIncome[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same list as ______typeParameters49.
            /// </summary>
            static readonly Type[] ______typeParameters50 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceIncomeHistoryQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Income history through GetCmIncomeHistory, also without the Async suffix.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceIncome[]>> GetCmIncomeHistory(
                global::BinanceAPI.QueryParams.BinanceIncomeHistoryQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetCmIncomeHistory",
                    ______typeParameters50
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceIncome[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Token-only list for creating a listen key.
            /// </summary>
            static readonly Type[] ______typeParameters51 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Returns a BinanceListenKey, whose key is passed to the two methods below.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceListenKey>> CreateListenKeyAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CreateListenKeyAsync",
                    ______typeParameters51
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceListenKey>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// { string, CancellationToken } list, shared with CloseListenKeyAsync.
            /// </summary>
            static readonly Type[] ______typeParameters52 = new Type[] { typeof(string), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Pings a listen key; the result type is object because the interface declares
            /// ApiResponse&lt;object&gt;.
            /// </summary>
            public async Task<ApiResponse<object>> PingListenKeyAsync(
                string listenKey,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { listenKey, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "PingListenKeyAsync",
                    ______typeParameters52
                );

                return await ((Task<ApiResponse<object>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same list as ______typeParameters52; this is the last lookup list of the class.
            /// </summary>
            static readonly Type[] ______typeParameters53 = new Type[] { typeof(string), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Closes a listen key. It is identical to the ping call except for the name string.
            /// </summary>
            public async Task<ApiResponse<object>> CloseListenKeyAsync(
                string listenKey,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { listenKey, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CloseListenKeyAsync",
                    ______typeParameters53
                );

                return await ((Task<ApiResponse<object>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Implements IBinanceSpotMarketDataApi on its own, as public methods. It matches the
        /// explicit spot members of the margin market-data class one for one.
        /// </summary>
        [ExcludeFromCodeCoverage]
        [DebuggerNonUserCode]
        [global::BinanceAPIRefitInternalGenerated.Preserve]
        [Obfuscation(Exclude = true)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        class BinanceAPIIBinanceSpotMarketDataApi : global::BinanceAPI.IBinanceSpotMarketDataApi
        {
            /// <summary>
            /// Same constructor contract as the other implementations.
            /// </summary>
            public BinanceAPIIBinanceSpotMarketDataApi(HttpClient client, IRequestBuilder requestBuilder)
            {
                this.requestBuilder = requestBuilder;

                Client = client;
            }

            public HttpClient Client { get; }
            readonly IRequestBuilder requestBuilder;
            /// <summary>
            /// Token-only list for TestConnectivityAsync.
            /// </summary>
            static readonly Type[] ______typeParameters = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Public spot connectivity test; it returns ApiResponse&lt;object&gt;.
            /// </summary>
            public async Task<ApiResponse<object>> TestConnectivityAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "TestConnectivityAsync",
                    ______typeParameters
                );

                return await ((Task<ApiResponse<object>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Token-only list for GetExchangeInfoAsync.
            /// </summary>
            static readonly Type[] ______typeParameters0 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Spot exchange info, returned as a single BinanceExchangeInfo.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceExchangeInfo>> GetExchangeInfoAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetExchangeInfoAsync",
                    ______typeParameters0
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceExchangeInfo>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// { string, int, CancellationToken } for the spot order book.
            /// </summary>
            static readonly Type[] ______typeParameters1 = new Type[] { typeof(string), typeof(int), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Spot order book. symbol and limit are forwarded, with limit boxed as an int.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceOrderBook>> GetOrderBookAsync(
                string symbol,
                int limit,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { symbol, limit, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetOrderBookAsync",
                    ______typeParameters1
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceOrderBook>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Five-entry candlestick list.
            /// </summary>
            static readonly Type[] ______typeParameters2 = new Type[] { typeof(string), typeof(string), typeof(long), typeof(long), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Spot candlesticks; the range values are forwarded unchecked.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceBar[]>> GetCandlestickDataAsync(
                string symbol,
                string interval,
                long start,
                long end,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { symbol, interval, start, end, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetCandlestickDataAsync",
                    ______typeParameters2
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceBar[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Token-only list for spot price tickers.
            /// </summary>
            static readonly Type[] ______typeParameters3 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Spot price tickers, returned as an array.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceSymbolPriceTicker[]>> GetPriceTickersAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetPriceTickersAsync",
                    ______typeParameters3
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceSymbolPriceTicker[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Token-only list for spot tickers.
            /// </summary>
            static readonly Type[] ______typeParameters4 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Spot tickers, returned as an array of BinanceTicker.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTicker[]>> GetTickersAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetTickersAsync",
                    ______typeParameters4
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTicker[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Token-only list for spot book tickers.
            /// </summary>
            static readonly Type[] ______typeParameters5 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Spot book tickers, returned as an array of BinanceOrderBookTicker.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceOrderBookTicker[]>> GetBookTickersAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetBookTickersAsync",
                    ______typeParameters5
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceOrderBookTicker[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Recent-trades list.
            /// </summary>
            static readonly Type[] ______typeParameters6 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceTradesQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Spot recent trades from a BinanceTradesQueryParams object.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTrade[]>> GetRecentTradesAsync(
                global::BinanceAPI.QueryParams.BinanceTradesQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetRecentTradesAsync",
                    ______typeParameters6
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTrade[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Trades-history list with apiKey in the middle.
            /// </summary>
            static readonly Type[] ______typeParameters7 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceTradesQueryParams), typeof(string), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Spot trades history. apiKey is forwarded as given.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTrade[]>> GetTradesHistoryAsync(
                global::BinanceAPI.QueryParams.BinanceTradesQueryParams queryParams,
                string apiKey,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, apiKey, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetTradesHistoryAsync",
                    ______typeParameters7
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTrade[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Aggregated-trades list with apiKey in the middle.
            /// </summary>
            static readonly Type[] ______typeParameters8 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceAggregatedTradesQueryParams), typeof(string), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Spot aggregated-trade history.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceAggregatedTrade[]>> GetAggregatedTradesHistoryAsync(
                global::BinanceAPI.QueryParams.BinanceAggregatedTradesQueryParams queryParams,
                string apiKey,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, apiKey, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAggregatedTradesHistoryAsync",
                    ______typeParameters8
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceAggregatedTrade[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Implements IBinanceSpotTradingApi. It has the same listen-key, order and history calls
        /// as the other trading classes, plus TransferAsync.
        /// </summary>
        [ExcludeFromCodeCoverage]
        [DebuggerNonUserCode]
        [global::BinanceAPIRefitInternalGenerated.Preserve]
        [Obfuscation(Exclude = true)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        class BinanceAPIIBinanceSpotTradingApi : global::BinanceAPI.IBinanceSpotTradingApi
        {
            /// <summary>
            /// Same constructor contract as the other implementations.
            /// </summary>
            public BinanceAPIIBinanceSpotTradingApi(HttpClient client, IRequestBuilder requestBuilder)
            {
                this.requestBuilder = requestBuilder;

                Client = client;
            }

            public HttpClient Client { get; }
            readonly IRequestBuilder requestBuilder;
            /// <summary>
            /// Base-query list for spot account information.
            /// </summary>
            static readonly Type[] ______typeParameters = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Spot account information, returned as BinanceAccountInformation.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountInformation>> GetAccountInformationAsync(
                global::BinanceAPI.QueryParams.BinanceQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAccountInformationAsync",
                    ______typeParameters
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountInformation>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Rebates list.
            /// </summary>
            static readonly Type[] ______typeParameters0 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceUserRebatesInfoQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Spot rebates information.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceUserRebatesInfo>> GetUserRebatesInfoAsync(
                global::BinanceAPI.QueryParams.BinanceUserRebatesInfoQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetUserRebatesInfoAsync",
                    ______typeParameters0
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceUserRebatesInfo>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Token-only list for CreateListenKeyAsync.
            /// </summary>
            static readonly Type[] ______typeParameters1 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Creates a spot listen key.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceListenKey>> CreateListenKeyAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CreateListenKeyAsync",
                    ______typeParameters1
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceListenKey>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// { string, CancellationToken } list, shared with CloseListenKeyAsync.
            /// </summary>
            static readonly Type[] ______typeParameters2 = new Type[] { typeof(string), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Pings a spot listen key.
            /// </summary>
            public async Task<ApiResponse<object>> PingListenKeyAsync(
                string listenKey,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { listenKey, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "PingListenKeyAsync",
                    ______typeParameters2
                );

                return await ((Task<ApiResponse<object>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same list as ______typeParameters2.
            /// </summary>
            static readonly Type[] ______typeParameters3 = new Type[] { typeof(string), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Closes a spot listen key.
            /// </summary>
            public async Task<ApiResponse<object>> CloseListenKeyAsync(
                string listenKey,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { listenKey, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CloseListenKeyAsync",
                    ______typeParameters3
                );

                return await ((Task<ApiResponse<object>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Open-orders list.
            /// </summary>
            static readonly Type[] ______typeParameters4 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOpenOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Spot open orders.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>> GetCurrentOpenOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceOpenOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetCurrentOpenOrdersAsync",
                    ______typeParameters4
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Order-history list.
            /// </summary>
            static readonly Type[] ______typeParameters5 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Spot order history.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>> GetAllOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAllOrdersAsync",
                    ______typeParameters5
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// New-order list.
            /// </summary>
            static readonly Type[] ______typeParameters6 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceNewOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Places a spot order without validating the query object.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> NewOrderAsync(
                global::BinanceAPI.QueryParams.BinanceNewOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "NewOrderAsync",
                    ______typeParameters6
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Single-order query list.
            /// </summary>
            static readonly Type[] ______typeParameters7 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Queries one spot order.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> QueryOrderAsync(
                global::BinanceAPI.QueryParams.BinanceOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "QueryOrderAsync",
                    ______typeParameters7
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// OCO placement list.
            /// </summary>
            static readonly Type[] ______typeParameters8 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceNewOCOQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Places a spot OCO order and returns a BinanceOCO.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOCO>> NewOcoAsync(
                global::BinanceAPI.QueryParams.BinanceNewOCOQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "NewOcoAsync",
                    ______typeParameters8
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOCO>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Single-cancel list.
            /// </summary>
            static readonly Type[] ______typeParameters9 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels one spot order.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> CancelOrderAsync(
                global::BinanceAPI.QueryParams.BinanceCancelOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelOrderAsync",
                    ______typeParameters9
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Cancel-all-on-symbol list.
            /// </summary>
            static readonly Type[] ______typeParameters10 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelAllOrdersOnSymbolQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels all spot orders on one symbol.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>> CancelAllOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceCancelAllOrdersOnSymbolQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelAllOrdersAsync",
                    ______typeParameters10
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Account-trades list.
            /// </summary>
            static readonly Type[] ______typeParameters11 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceAccountTradesQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Spot account trades.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountTrade[]>> GetAccountTradesAsync(
                global::BinanceAPI.QueryParams.BinanceAccountTradesQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAccountTradesAsync",
                    ______typeParameters11
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountTrade[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Deposit-history list.
            /// </summary>
            static readonly Type[] ______typeParameters12 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceDepositHistoryQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Spot deposit history.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceDeposit[]>> GetDepositHistoryAsync(
                global::BinanceAPI.QueryParams.BinanceDepositHistoryQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetDepositHistoryAsync",
                    ______typeParameters12
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceDeposit[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Withdraw-history list.
            /// </summary>
            static readonly Type[] ______typeParameters13 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceWithdrawHistoryQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Spot withdraw history.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceWithdraw[]>> GetWithdrawHistoryAsync(
                global::BinanceAPI.QueryParams.BinanceWithdrawHistoryQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetWithdrawHistoryAsync",
                    ______typeParameters13
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceWithdraw[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// BinanceTransferQueryParams list, which appears only in this class.
            /// </summary>
            static readonly Type[] ______typeParameters14 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceTransferQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Transfers using the fields of the query object and returns a BinanceTransferResult.
            /// Amount and asset are forwarded unchecked.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceTransferResult>> TransferAsync(
                global::BinanceAPI.QueryParams.BinanceTransferQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "TransferAsync",
                    ______typeParameters14
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceTransferResult>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Implements IBinanceUsdtMFuturesMarketDataApi. Its members match the coin-margined
        /// market-data class in names, argument lists and result types; only the interface, and so
        /// the endpoints the request builder resolves, differ.
        /// </summary>
        [ExcludeFromCodeCoverage]
        [DebuggerNonUserCode]
        [global::BinanceAPIRefitInternalGenerated.Preserve]
        [Obfuscation(Exclude = true)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        class BinanceAPIIBinanceUsdtMFuturesMarketDataApi : global::BinanceAPI.IBinanceUsdtMFuturesMarketDataApi
        {
            /// <summary>
            /// Same constructor contract as the other implementations.
            /// </summary>
            public BinanceAPIIBinanceUsdtMFuturesMarketDataApi(HttpClient client, IRequestBuilder requestBuilder)
            {
                this.requestBuilder = requestBuilder;

                Client = client;
            }

            public HttpClient Client { get; }
            readonly IRequestBuilder requestBuilder;
            /// <summary>
            /// Token-only list for TestConnectivityAsync.
            /// </summary>
            static readonly Type[] ______typeParameters = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Connectivity test for this interface; it returns ApiResponse&lt;object&gt;.
            /// </summary>
            public async Task<ApiResponse<object>> TestConnectivityAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "TestConnectivityAsync",
                    ______typeParameters
                );

                return await ((Task<ApiResponse<object>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Token-only list for GetExchangeInfoAsync.
            /// </summary>
            static readonly Type[] ______typeParameters0 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Exchange info for this interface.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceExchangeInfo>> GetExchangeInfoAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetExchangeInfoAsync",
                    ______typeParameters0
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceExchangeInfo>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// { string, int, CancellationToken } order-book list.
            /// </summary>
            static readonly Type[] ______typeParameters1 = new Type[] { typeof(string), typeof(int), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Order book; symbol and limit are forwarded unchecked.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceOrderBook>> GetOrderBookAsync(
                string symbol,
                int limit,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { symbol, limit, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetOrderBookAsync",
                    ______typeParameters1
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceOrderBook>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Five-entry candlestick list.
            /// </summary>
            static readonly Type[] ______typeParameters2 = new Type[] { typeof(string), typeof(string), typeof(long), typeof(long), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Candlesticks; the start and end longs pass through unchanged.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceBar[]>> GetCandlestickDataAsync(
                string symbol,
                string interval,
                long start,
                long end,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { symbol, interval, start, end, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetCandlestickDataAsync",
                    ______typeParameters2
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceBar[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Token-only list for price tickers.
            /// </summary>
            static readonly Type[] ______typeParameters3 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Price tickers, returned as an array.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceSymbolPriceTicker[]>> GetPriceTickersAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetPriceTickersAsync",
                    ______typeParameters3
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceSymbolPriceTicker[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Token-only list for tickers.
            /// </summary>
            static readonly Type[] ______typeParameters4 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Tickers, returned as an array.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTicker[]>> GetTickersAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetTickersAsync",
                    ______typeParameters4
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTicker[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Token-only list for book tickers.
            /// </summary>
            static readonly Type[] ______typeParameters5 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Book tickers, returned as an array.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceOrderBookTicker[]>> GetBookTickersAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetBookTickersAsync",
                    ______typeParameters5
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceOrderBookTicker[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Recent-trades list.
            /// </summary>
            static readonly Type[] ______typeParameters6 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceTradesQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Recent trades from the query object.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTrade[]>> GetRecentTradesAsync(
                global::BinanceAPI.QueryParams.BinanceTradesQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetRecentTradesAsync",
                    ______typeParameters6
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTrade[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Trades-history list with apiKey in the middle.
            /// </summary>
            static readonly Type[] ______typeParameters7 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceTradesQueryParams), typeof(string), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Trades history; apiKey is forwarded as given.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTrade[]>> GetTradesHistoryAsync(
                global::BinanceAPI.QueryParams.BinanceTradesQueryParams queryParams,
                string apiKey,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, apiKey, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetTradesHistoryAsync",
                    ______typeParameters7
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceTrade[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Aggregated-trades list.
            /// </summary>
            static readonly Type[] ______typeParameters8 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceAggregatedTradesQueryParams), typeof(string), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Aggregated-trade history.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceAggregatedTrade[]>> GetAggregatedTradesHistoryAsync(
                global::BinanceAPI.QueryParams.BinanceAggregatedTradesQueryParams queryParams,
                string apiKey,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, apiKey, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAggregatedTradesHistoryAsync",
                    ______typeParameters8
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceAggregatedTrade[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Open-interest-history list.
            /// </summary>
            static readonly Type[] ______typeParameters9 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOpenInterestHistoryQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Open-interest statistics, returned as an array.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceOpenInterestStatistics[]>> GetOpenInterestHistoryAsync(
                global::BinanceAPI.QueryParams.BinanceOpenInterestHistoryQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetOpenInterestHistoryAsync",
                    ______typeParameters9
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceOpenInterestStatistics[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Funding-rate-history list.
            /// </summary>
            static readonly Type[] ______typeParameters10 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceFundingRateHistoryQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Funding rates, returned as an array.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceFundingRate[]>> GetFundingRateHistoryAsync(
                global::BinanceAPI.QueryParams.BinanceFundingRateHistoryQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetFundingRateHistoryAsync",
                    ______typeParameters10
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceFundingRate[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Token-only list for premium indices; it is the last array of this class.
            /// </summary>
            static readonly Type[] ______typeParameters11 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Premium indices, returned as an array.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinancePremiumIndex[]>> GetPremiumIndicesAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetPremiumIndicesAsync",
                    ______typeParameters11
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinancePremiumIndex[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Implements IBinanceUsdtMFuturesTradingApi. It follows the coin-margined trading class
        /// and adds GetAssetIndicesAsync, the multi-assets mode read and change calls, and
        /// GetSymbolsConfiguration. Because GetAssetIndicesAsync comes first, the array numbering
        /// here is shifted by one compared with the coin-margined class.
        /// </summary>
        [ExcludeFromCodeCoverage]
        [DebuggerNonUserCode]
        [global::BinanceAPIRefitInternalGenerated.Preserve]
        [Obfuscation(Exclude = true)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        class BinanceAPIIBinanceUsdtMFuturesTradingApi : global::BinanceAPI.IBinanceUsdtMFuturesTradingApi
        {
            /// <summary>
            /// Same constructor contract as the other implementations.
            /// </summary>
            public BinanceAPIIBinanceUsdtMFuturesTradingApi(HttpClient client, IRequestBuilder requestBuilder)
            {
                this.requestBuilder = requestBuilder;

                Client = client;
            }

            public HttpClient Client { get; }
            readonly IRequestBuilder requestBuilder;
            /// <summary>
            /// Token-only list for GetAssetIndicesAsync.
            /// </summary>
            static readonly Type[] ______typeParameters = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Returns an array of BinanceAssetIndex from the MarketData models, although this is
            /// the trading interface.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceAssetIndex[]>> GetAssetIndicesAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAssetIndicesAsync",
                    ______typeParameters
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.MarketData.BinanceAssetIndex[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Base-query list for account information.
            /// </summary>
            static readonly Type[] ______typeParameters0 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Account information, returned as BinanceAccountInformation.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountInformation>> GetAccountInformationAsync(
                global::BinanceAPI.QueryParams.BinanceQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAccountInformationAsync",
                    ______typeParameters0
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountInformation>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Rebates list.
            /// </summary>
            static readonly Type[] ______typeParameters1 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceUserRebatesInfoQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Rebates information.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceUserRebatesInfo>> GetUserRebatesInfoAsync(
                global::BinanceAPI.QueryParams.BinanceUserRebatesInfoQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetUserRebatesInfoAsync",
                    ______typeParameters1
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceUserRebatesInfo>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Token-only list for CreateListenKeyAsync.
            /// </summary>
            static readonly Type[] ______typeParameters2 = new Type[] { typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Creates a listen key.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceListenKey>> CreateListenKeyAsync(
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CreateListenKeyAsync",
                    ______typeParameters2
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceListenKey>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// { string, CancellationToken } list, shared with CloseListenKeyAsync.
            /// </summary>
            static readonly Type[] ______typeParameters3 = new Type[] { typeof(string), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Pings a listen key.
            /// </summary>
            public async Task<ApiResponse<object>> PingListenKeyAsync(
                string listenKey,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { listenKey, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "PingListenKeyAsync",
                    ______typeParameters3
                );

                return await ((Task<ApiResponse<object>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same list as ______typeParameters3.
            /// </summary>
            static readonly Type[] ______typeParameters4 = new Type[] { typeof(string), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Closes a listen key.
            /// </summary>
            public async Task<ApiResponse<object>> CloseListenKeyAsync(
                string listenKey,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { listenKey, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CloseListenKeyAsync",
                    ______typeParameters4
                );

                return await ((Task<ApiResponse<object>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Open-orders list, shared with GetCurrentOpenAlgoOrdersAsync.
            /// </summary>
            static readonly Type[] ______typeParameters5 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOpenOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Open orders.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>> GetCurrentOpenOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceOpenOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetCurrentOpenOrdersAsync",
                    ______typeParameters5
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Order-history list, shared with GetAllAlgoOrdersAsync.
            /// </summary>
            static readonly Type[] ______typeParameters6 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Order history.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>> GetAllOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAllOrdersAsync",
                    ______typeParameters6
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// New-order list, shared with NewAlgoOrderAsync.
            /// </summary>
            static readonly Type[] ______typeParameters7 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceNewOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Places an order without validating the query object.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> NewOrderAsync(
                global::BinanceAPI.QueryParams.BinanceNewOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "NewOrderAsync",
                    ______typeParameters7
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Single-order query list, shared with QueryAlgoOrderAsync.
            /// </summary>
            static readonly Type[] ______typeParameters8 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Queries one order.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> QueryOrderAsync(
                global::BinanceAPI.QueryParams.BinanceOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "QueryOrderAsync",
                    ______typeParameters8
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Batch-placement list.
            /// </summary>
            static readonly Type[] ______typeParameters9 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinancePlaceMultipleOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Places several orders and returns an array of BinanceOrder.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>> PlaceMultipleOrdersAsync(
                global::BinanceAPI.QueryParams.BinancePlaceMultipleOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "PlaceMultipleOrdersAsync",
                    ______typeParameters9
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Single-cancel list, shared with CancelAlgoOrderAsync.
            /// </summary>
            static readonly Type[] ______typeParameters10 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels one order.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> CancelOrderAsync(
                global::BinanceAPI.QueryParams.BinanceCancelOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelOrderAsync",
                    ______typeParameters10
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// BinanceCancelOrdersQueryParams (plural) list.
            /// </summary>
            static readonly Type[] ______typeParameters11 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels several orders and returns BinanceCancelAllOrdersResult.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>> CancelOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceCancelOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelOrdersAsync",
                    ______typeParameters11
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Cancel-all-on-symbol list, shared with CancelAllAlgoOrdersAsync.
            /// </summary>
            static readonly Type[] ______typeParameters12 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelAllOrdersOnSymbolQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels all orders on one symbol.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>> CancelAllOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceCancelAllOrdersOnSymbolQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelAllOrdersAsync",
                    ______typeParameters12
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same contents as ______typeParameters5; only the name string routes this to the algo
            /// endpoint.
            /// </summary>
            static readonly Type[] ______typeParameters13 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOpenOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Open algo orders.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>> GetCurrentOpenAlgoOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceOpenOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetCurrentOpenAlgoOrdersAsync",
                    ______typeParameters13
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same contents as ______typeParameters6.
            /// </summary>
            static readonly Type[] ______typeParameters14 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOrdersQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Algo order history.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>> GetAllAlgoOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceOrdersQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAllAlgoOrdersAsync",
                    ______typeParameters14
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same contents as ______typeParameters7.
            /// </summary>
            static readonly Type[] ______typeParameters15 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceNewOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Places an algo order.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> NewAlgoOrderAsync(
                global::BinanceAPI.QueryParams.BinanceNewOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "NewAlgoOrderAsync",
                    ______typeParameters15
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same contents as ______typeParameters8.
            /// </summary>
            static readonly Type[] ______typeParameters16 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Queries one algo order.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> QueryAlgoOrderAsync(
                global::BinanceAPI.QueryParams.BinanceOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "QueryAlgoOrderAsync",
                    ______typeParameters16
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same contents as ______typeParameters10.
            /// </summary>
            static readonly Type[] ______typeParameters17 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelOrderQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels one algo order.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>> CancelAlgoOrderAsync(
                global::BinanceAPI.QueryParams.BinanceCancelOrderQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelAlgoOrderAsync",
                    ______typeParameters17
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceOrder>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Same contents as ______typeParameters12.
            /// </summary>
            static readonly Type[] ______typeParameters18 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceCancelAllOrdersOnSymbolQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Cancels all algo orders on one symbol.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>> CancelAllAlgoOrdersAsync(
                global::BinanceAPI.QueryParams.BinanceCancelAllOrdersOnSymbolQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "CancelAllAlgoOrdersAsync",
                    ______typeParameters18
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceCancelAllOrdersResult>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Account-trades list.
            /// </summary>
            static readonly Type[] ______typeParameters19 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceAccountTradesQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Account trades.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountTrade[]>> GetAccountTradesAsync(
                global::BinanceAPI.QueryParams.BinanceAccountTradesQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetAccountTradesAsync",
                    ______typeParameters19
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceAccountTrade[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Base-query list for positions.
            /// </summary>
            static readonly Type[] ______typeParameters20 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Positions, returned as an array of BinancePosition.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinancePosition[]>> GetPositionsAsync(
                global::BinanceAPI.QueryParams.BinanceQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetPositionsAsync",
                    ______typeParameters20
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinancePosition[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Base-query list for leverage info.
            /// </summary>
            static readonly Type[] ______typeParameters21 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Leverage info, returned as an array.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceLeverageInfo[]>> GetLeverageInfoAsync(
                global::BinanceAPI.QueryParams.BinanceQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetLeverageInfoAsync",
                    ______typeParameters21
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceLeverageInfo[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Base-query list for the position-mode read.
            /// </summary>
            static readonly Type[] ______typeParameters22 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Reads the position mode.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinancePositionMode>> GetPositionModeAsync(
                global::BinanceAPI.QueryParams.BinanceQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetPositionModeAsync",
                    ______typeParameters22
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinancePositionMode>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Change-position-mode list.
            /// </summary>
            static readonly Type[] ______typeParameters23 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceChangePositionModeQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Changes the position mode and returns a BinanceResult.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceResult>> ChangePositionModeAsync(
                global::BinanceAPI.QueryParams.BinanceChangePositionModeQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "ChangePositionModeAsync",
                    ______typeParameters23
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceResult>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Income-history list paired with the suffix-less name "GetIncomeHistory".
            /// </summary>
            static readonly Type[] ______typeParameters24 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceIncomeHistoryQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Income history; like the coin-margined version, the name has no Async suffix.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceIncome[]>> GetIncomeHistory(
                global::BinanceAPI.QueryParams.BinanceIncomeHistoryQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetIncomeHistory",
                    ______typeParameters24
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceIncome[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Change-leverage list.
            /// </summary>
            static readonly Type[] ______typeParameters25 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceChangeLeverageQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Changes leverage and returns a BinanceLeverage.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceLeverage>> ChangeLeverageAsync(
                global::BinanceAPI.QueryParams.BinanceChangeLeverageQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "ChangeLeverageAsync",
                    ______typeParameters25
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceLeverage>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Change-margin-type list.
            /// </summary>
            static readonly Type[] ______typeParameters26 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceChangeMarginTypeQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Changes the margin type and returns a BinanceResult.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceResult>> ChangeMarginTypeAsync(
                global::BinanceAPI.QueryParams.BinanceChangeMarginTypeQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "ChangeMarginTypeAsync",
                    ______typeParameters26
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceResult>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Base-query list, routed by name to the multi-assets mode read.
            /// </summary>
            static readonly Type[] ______typeParameters27 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Reads the multi-assets mode as a BinanceMultiAssetsMode, a model no other class here
            /// returns.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceMultiAssetsMode>> GetMultiAssetsModeAsync(
                global::BinanceAPI.QueryParams.BinanceQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetMultiAssetsModeAsync",
                    ______typeParameters27
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceMultiAssetsMode>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// BinanceChangeMultiAssetsModeQueryParams list.
            /// </summary>
            static readonly Type[] ______typeParameters28 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceChangeMultiAssetsModeQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Changes the multi-assets mode and returns a BinanceResult.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceResult>> ChangeMultiAssetsModeAsync(
                global::BinanceAPI.QueryParams.BinanceChangeMultiAssetsModeQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "ChangeMultiAssetsModeAsync",
                    ______typeParameters28
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceResult>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }

            /// <summary>
            /// Symbol-configuration list, the last lookup list in the file.
            /// </summary>
            static readonly Type[] ______typeParameters29 = new Type[] { typeof(global::BinanceAPI.QueryParams.BinanceSymbolConfigurationQueryParams), typeof(global::System.Threading.CancellationToken) };
            /// <summary>
            /// Returns an array of BinanceSymbolConfiguration. The name has neither an Async suffix
            /// nor a Um prefix, unlike the portfolio-margin version, and the lookup string matches
            /// it exactly.
            /// </summary>
            public async Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceSymbolConfiguration[]>> GetSymbolsConfiguration(
                global::BinanceAPI.QueryParams.BinanceSymbolConfigurationQueryParams queryParams,
                global::System.Threading.CancellationToken cancellation)
            {
                var arguments = new object[] { queryParams, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod(
                    "GetSymbolsConfiguration",
                    ______typeParameters29
                );

                return await ((Task<ApiResponse<global::BinanceAPI.Models.Trading.BinanceSymbolConfiguration[]>>)______func(Client, arguments))
                    .ConfigureAwait(false);
            }
        }
    }
}
#pragma warning restore

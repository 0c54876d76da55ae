/*
 * Implements each of the five SoldeZa API interfaces with a class that turns every call into an
 * HTTP request through Refit. Each method packs its arguments into an object array in signature
 * order and asks the class's IRequestBuilder for the function that matches its interface method by
 * name and parameter types. It runs that function against the class's HttpClient and casts the
 * returned object to the method's task type before awaiting it. The static Type arrays beside each
 * class are those parameter-type lists, one per method. RestService.For in SoldeZaClient creates
 * these classes, passing the shared HttpClient and a request builder. A marker attribute declared
 * at the end is applied to Generated and to each nested class.
 */
namespace Refit.Implementation
{
    [global::System.Diagnostics.CodeAnalysis.ExcludeFromCodeCoverage]
    [global::System.Diagnostics.DebuggerNonUserCode]
    [global::SoldeZa.APIRefitInternalGenerated.Preserve]
    [global::System.Reflection.Obfuscation(Exclude=true)]
    [global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Never)]
    static partial class Generated
    {
        #pragma warning disable 1591

        /// <summary>
        /// Defining a module initializer hook that triggers on <see cref="Initialize"/>
        /// and will automatically register <see cref="global::Refit.Implementation.Generated"/>.
        /// </summary>
        /// <remarks>
        /// This entire class is generated with interfaces sourced from
        /// the SoldeZa.API project.
        /// </remarks>
        [global::System.Runtime.CompilerServices.ModuleInitializer]
        [global::System.Diagnostics.CodeAnalysis.DynamicDependency(
            global::System.Diagnostics.CodeAnalysis.DynamicallyAccessedMemberTypes.All,
            typeof(global::Refit.Implementation.Generated))]
        public static void Initialize()
        {
        }
        #pragma warning restore 1591

        /// <summary>
        /// Parameter-type lists that let Refit pick each accounting method by name and signature.
        /// Each array must list the interface method's parameter types in order, with
        /// CancellationToken last where the method has one. Being static readonly, each array is
        /// built once rather than on every call.
        /// </summary>
        static readonly global::System.Type[] ______typeParameters = new global::System.Type[] { typeof(global::System.Threading.CancellationToken) };
        static readonly global::System.Type[] ______typeParameters0 = new global::System.Type[] { typeof(global::System.Threading.CancellationToken) };
        /// <summary>
        /// ChangeCollateralAsync declares IDictionary&lt;string, double&gt;, so the list names that
        /// interface type and not Dictionary; a concrete type here would not match the declared
        /// signature.
        /// </summary>
        static readonly global::System.Type[] ______typeParameters1 = new global::System.Type[] { typeof(global::System.Collections.Generic.IDictionary<string, double>), typeof(global::System.Threading.CancellationToken) };
        static readonly global::System.Type[] ______typeParameters2 = new global::System.Type[] { typeof(string), typeof(global::System.Threading.CancellationToken) };

        [global::System.Diagnostics.CodeAnalysis.ExcludeFromCodeCoverage]
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::SoldeZa.APIRefitInternalGenerated.Preserve]
        [global::System.Reflection.Obfuscation(Exclude=true)]
        [global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Never)]
        partial class SoldeZaAPIISoldeZaAccountingApi
            : SoldeZa.API.ISoldeZaAccountingApi
        {
            /// <inheritdoc />
            public global::System.Net.Http.HttpClient Client { get; }
            /// <summary>
            /// Refit request builder for ISoldeZaAccountingApi, supplied through the constructor;
            /// every method below asks it for its request function.
            /// </summary>
            readonly global::Refit.IRequestBuilder requestBuilder;

            /// <inheritdoc />
            public SoldeZaAPIISoldeZaAccountingApi(global::System.Net.Http.HttpClient client, global::Refit.IRequestBuilder requestBuilder)
            {
                // Every request of this instance goes through this HttpClient, so its BaseAddress
                // and handler decide where requests go and which headers they carry.
                Client = client;
                this.requestBuilder = requestBuilder;
            }

            /// <inheritdoc />
            public async global::System.Threading.Tasks.Task<global::System.Collections.Generic.Dictionary<string, global::SoldeZa.API.Models.Accounting.SoldeZaBalance>> GetBalancesAsync(global::System.Threading.CancellationToken cancellation)
            {
                // Arguments must sit in the same order as the types in ______typeParameters. Refit
                // reads the CancellationToken from this array and passes it to the HTTP send, so
                // cancelling the token aborts the request.
                var ______arguments = new object[] { cancellation };
                // The function is looked up on each call by method name plus parameter types; a
                // name or type list that matches no interface method makes the lookup fail before
                // any request is sent.
                var ______func = requestBuilder.BuildRestResultFuncForMethod("GetBalancesAsync", global::Refit.Implementation.Generated.______typeParameters);
                // The function returns object, so this cast only succeeds while the interface
                // method declares a task of a string-keyed SoldeZaBalance dictionary.
                // ConfigureAwait(false) keeps the continuation off the caller's synchronization
                // context, so callers that block on the task do not deadlock.
                return await (global::System.Threading.Tasks.Task<global::System.Collections.Generic.Dictionary<string, global::SoldeZa.API.Models.Accounting.SoldeZaBalance>>)______func(this.Client, ______arguments).ConfigureAwait(false);
            }

            /// <inheritdoc />
            public async global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.Accounting.SoldeZaMargin> GetMarginAsync(global::System.Threading.CancellationToken cancellation)
            {
                var ______arguments = new object[] { cancellation };
                // Uses ______typeParameters0, whose content equals ______typeParameters; keeping
                // one array per method means editing one method's list leaves the others intact.
                var ______func = requestBuilder.BuildRestResultFuncForMethod("GetMarginAsync", global::Refit.Implementation.Generated.______typeParameters0);
                // Awaits a single SoldeZaMargin object rather than a collection.
                return await (global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.Accounting.SoldeZaMargin>)______func(this.Client, ______arguments).ConfigureAwait(false);
            }

            /// <inheritdoc />
            public async global::System.Threading.Tasks.Task ChangeCollateralAsync(global::System.Collections.Generic.IDictionary<string, double> collateral, global::System.Threading.CancellationToken cancellation)
            {
                // The collateral dictionary goes first and the token second, matching the types in
                // ______typeParameters1.
                var ______arguments = new object[] { collateral, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod("ChangeCollateralAsync", global::Refit.Implementation.Generated.______typeParameters1);
                // Plain Task: there is no response value to return, but awaiting still surfaces
                // failures, and by Refit's default behaviour a non-success status raises
                // ApiException here.
                await (global::System.Threading.Tasks.Task)______func(this.Client, ______arguments).ConfigureAwait(false);
            }

            /// <inheritdoc />
            public async global::System.Threading.Tasks.Task SetPrimaryCollateralAsync(string currency, global::System.Threading.CancellationToken cancellation)
            {
                // The currency string is the only request value; ______typeParameters2 pairs it
                // with the token.
                var ______arguments = new object[] { currency, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod("SetPrimaryCollateralAsync", global::Refit.Implementation.Generated.______typeParameters2);
                await (global::System.Threading.Tasks.Task)______func(this.Client, ______arguments).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Type lists for the authentication methods. LogoutAsync has no entry here because it
        /// takes no parameters and passes an empty array instead.
        /// </summary>
        static readonly global::System.Type[] ______typeParameters3 = new global::System.Type[] { typeof(global::System.Threading.CancellationToken) };
        static readonly global::System.Type[] ______typeParameters4 = new global::System.Type[] { typeof(global::SoldeZa.API.Models.Authorization.SoldeZaLoginRequest), typeof(global::System.Threading.CancellationToken) };
        /// <summary>
        /// LoginDeviceAsync takes a string code after the login request, so its list has three
        /// entries in that order.
        /// </summary>
        static readonly global::System.Type[] ______typeParameters5 = new global::System.Type[] { typeof(global::SoldeZa.API.Models.Authorization.SoldeZaLoginRequest), typeof(string), typeof(global::System.Threading.CancellationToken) };
        static readonly global::System.Type[] ______typeParameters6 = new global::System.Type[] { typeof(global::SoldeZa.API.Models.Authorization.SoldeZaDeviceInfo), typeof(global::System.Threading.CancellationToken) };

        [global::System.Diagnostics.CodeAnalysis.ExcludeFromCodeCoverage]
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::SoldeZa.APIRefitInternalGenerated.Preserve]
        [global::System.Reflection.Obfuscation(Exclude=true)]
        [global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Never)]
        partial class SoldeZaAPIISoldeZaAuthenticationApi
            : SoldeZa.API.ISoldeZaAuthenticationApi
        {
            /// <inheritdoc />
            public global::System.Net.Http.HttpClient Client { get; }
            /// <summary>
            /// Request builder for ISoldeZaAuthenticationApi; each instance keeps its own, set once
            /// in the constructor.
            /// </summary>
            readonly global::Refit.IRequestBuilder requestBuilder;

            /// <inheritdoc />
            public SoldeZaAPIISoldeZaAuthenticationApi(global::System.Net.Http.HttpClient client, global::Refit.IRequestBuilder requestBuilder)
            {
                Client = client;
                this.requestBuilder = requestBuilder;
            }

            /// <inheritdoc />
            public async global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.Authorization.SoldeZaAuthorizationResult> GetDemoTokenAsync(global::System.Threading.CancellationToken cancellation)
            {
                // Only the token is passed, so the request carries nothing from the caller beyond
                // what the HttpClient and its handler add.
                var ______arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod("GetDemoTokenAsync", global::Refit.Implementation.Generated.______typeParameters3);
                // Returns a SoldeZaAuthorizationResult, the same type that LoginAsync,
                // LoginDeviceAsync and ProvideDeviceInfo return.
                return await (global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.Authorization.SoldeZaAuthorizationResult>)______func(this.Client, ______arguments).ConfigureAwait(false);
            }

            /// <inheritdoc />
            public async global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.Authorization.SoldeZaAuthorizationResult> LoginAsync(global::SoldeZa.API.Models.Authorization.SoldeZaLoginRequest request, global::System.Threading.CancellationToken cancellation)
            {
                // The login request precedes the token, matching ______typeParameters4.
                var ______arguments = new object[] { request, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod("LoginAsync", global::Refit.Implementation.Generated.______typeParameters4);
                return await (global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.Authorization.SoldeZaAuthorizationResult>)______func(this.Client, ______arguments).ConfigureAwait(false);
            }

            /// <inheritdoc />
            public async global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.Authorization.SoldeZaAuthorizationResult> LoginDeviceAsync(global::SoldeZa.API.Models.Authorization.SoldeZaLoginRequest request, string code, global::System.Threading.CancellationToken cancellation)
            {
                // The order is the login request, then the code string, then the token. Swapping
                // code and request would still compile as object[], but would not match the
                // parameter positions Refit expects.
                var ______arguments = new object[] { request, code, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod("LoginDeviceAsync", global::Refit.Implementation.Generated.______typeParameters5);
                return await (global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.Authorization.SoldeZaAuthorizationResult>)______func(this.Client, ______arguments).ConfigureAwait(false);
            }

            /// <inheritdoc />
            public async global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.Authorization.SoldeZaAuthorizationResult> ProvideDeviceInfo(global::SoldeZa.API.Models.Authorization.SoldeZaDeviceInfo deviceInfo, global::System.Threading.CancellationToken cancellation)
            {
                // The method name handed to Refit must be the exact interface name, here without
                // an Async suffix, or the lookup finds no method.
                var ______arguments = new object[] { deviceInfo, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod("ProvideDeviceInfo", global::Refit.Implementation.Generated.______typeParameters6);
                return await (global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.Authorization.SoldeZaAuthorizationResult>)______func(this.Client, ______arguments).ConfigureAwait(false);
            }

            /// <inheritdoc />
            public async global::System.Threading.Tasks.Task LogoutAsync()
            {
                // With no parameters, both the argument array and the type list are empty; because
                // there is no CancellationToken, the caller cannot cancel this request.
                var ______arguments = new object[] {  };
                var ______func = requestBuilder.BuildRestResultFuncForMethod("LogoutAsync", global::System.Array.Empty<global::System.Type>());
                await (global::System.Threading.Tasks.Task)______func(this.Client, ______arguments).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Market-data type lists. GetHistoricalPricesAsync has three long values in a row, so only
        /// their positions, not their types, tell Refit which value is timeframe, from or to.
        /// </summary>
        static readonly global::System.Type[] ______typeParameters7 = new global::System.Type[] { typeof(string), typeof(long), typeof(long), typeof(long), typeof(global::System.Threading.CancellationToken) };
        static readonly global::System.Type[] ______typeParameters8 = new global::System.Type[] { typeof(global::System.Threading.CancellationToken) };
        /// <summary>
        /// GetLatestTradesAsync takes the pair string, then a single long from value.
        /// </summary>
        static readonly global::System.Type[] ______typeParameters9 = new global::System.Type[] { typeof(string), typeof(long), typeof(global::System.Threading.CancellationToken) };
        static readonly global::System.Type[] ______typeParameters10 = new global::System.Type[] { typeof(string), typeof(global::System.Threading.CancellationToken) };

        [global::System.Diagnostics.CodeAnalysis.ExcludeFromCodeCoverage]
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::SoldeZa.APIRefitInternalGenerated.Preserve]
        [global::System.Reflection.Obfuscation(Exclude=true)]
        [global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Never)]
        partial class SoldeZaAPIISoldeZaMarketDataApi
            : SoldeZa.API.ISoldeZaMarketDataApi
        {
            /// <inheritdoc />
            public global::System.Net.Http.HttpClient Client { get; }
            /// <summary>
            /// Request builder for ISoldeZaMarketDataApi, set once in the constructor.
            /// </summary>
            readonly global::Refit.IRequestBuilder requestBuilder;

            /// <inheritdoc />
            public SoldeZaAPIISoldeZaMarketDataApi(global::System.Net.Http.HttpClient client, global::Refit.IRequestBuilder requestBuilder)
            {
                Client = client;
                this.requestBuilder = requestBuilder;
            }

            /// <inheritdoc />
            public async global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.SoldeZaData> GetHistoricalPricesAsync(string pair, long timeframe, long from, long to, global::System.Threading.CancellationToken cancellation)
            {
                // Example: pair "BTCUSD", timeframe 60, from 1000 and to 2000 give { "BTCUSD",
                // 60L, 1000L, 2000L, token }. Passing to before from would send the two bounds
                // swapped, with no error raised here.
                var ______arguments = new object[] { pair, timeframe, from, to, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod("GetHistoricalPricesAsync", global::Refit.Implementation.Generated.______typeParameters7);
                // Every market-data method returns the SoldeZaData envelope; only the members the
                // response fills are set, and the rest stay null.
                return await (global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.SoldeZaData>)______func(this.Client, ______arguments).ConfigureAwait(false);
            }

            /// <inheritdoc />
            public async global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.SoldeZaData> GetLatestPricesAsync(global::System.Threading.CancellationToken cancellation)
            {
                var ______arguments = new object[] { cancellation };
                // Looks up GetLatestPricesAsync with ______typeParameters8, a list holding only
                // CancellationToken.
                var ______func = requestBuilder.BuildRestResultFuncForMethod("GetLatestPricesAsync", global::Refit.Implementation.Generated.______typeParameters8);
                return await (global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.SoldeZaData>)______func(this.Client, ______arguments).ConfigureAwait(false);
            }

            /// <inheritdoc />
            public async global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.SoldeZaData> GetLatestTradesAsync(string pair, long from, global::System.Threading.CancellationToken cancellation)
            {
                // The pair and the long from value are passed in that order, ahead of the token.
                var ______arguments = new object[] { pair, from, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod("GetLatestTradesAsync", global::Refit.Implementation.Generated.______typeParameters9);
                return await (global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.SoldeZaData>)______func(this.Client, ______arguments).ConfigureAwait(false);
            }

            /// <inheritdoc />
            public async global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.SoldeZaData> GetFullBookAsync(string pair, global::System.Threading.CancellationToken cancellation)
            {
                // Only the pair and the token are sent; the reply is the same SoldeZaData envelope
                // the other market-data calls return.
                var ______arguments = new object[] { pair, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod("GetFullBookAsync", global::Refit.Implementation.Generated.______typeParameters10);
                return await (global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.SoldeZaData>)______func(this.Client, ______arguments).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// The single symbols method takes only a token.
        /// </summary>
        static readonly global::System.Type[] ______typeParameters11 = new global::System.Type[] { typeof(global::System.Threading.CancellationToken) };

        [global::System.Diagnostics.CodeAnalysis.ExcludeFromCodeCoverage]
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::SoldeZa.APIRefitInternalGenerated.Preserve]
        [global::System.Reflection.Obfuscation(Exclude=true)]
        [global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Never)]
        partial class SoldeZaAPIISoldeZaSymbolsApi
            : SoldeZa.API.ISoldeZaSymbolsApi
        {
            /// <inheritdoc />
            public global::System.Net.Http.HttpClient Client { get; }
            /// <summary>
            /// Request builder for ISoldeZaSymbolsApi, set once in the constructor.
            /// </summary>
            readonly global::Refit.IRequestBuilder requestBuilder;

            /// <inheritdoc />
            public SoldeZaAPIISoldeZaSymbolsApi(global::System.Net.Http.HttpClient client, global::Refit.IRequestBuilder requestBuilder)
            {
                Client = client;
                this.requestBuilder = requestBuilder;
            }

            /// <inheritdoc />
            public async global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.MarketData.SoldeZaAsset[]> GetAssetsAsync(global::System.Threading.CancellationToken cancellation)
            {
                var ______arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod("GetAssetsAsync", global::Refit.Implementation.Generated.______typeParameters11);
                // Result is an array of SoldeZaAsset; the cast fails if the interface declares any
                // other return type.
                return await (global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.MarketData.SoldeZaAsset[]>)______func(this.Client, ______arguments).ConfigureAwait(false);
            }
        }
        /// <summary>
        /// Trading type lists. ModifyOrderAsync and ClosePositionAsync each take an id string
        /// before their request object, and GetOrderHistoryAsync takes a long.
        /// </summary>
        static readonly global::System.Type[] ______typeParameters12 = new global::System.Type[] { typeof(global::System.Threading.CancellationToken) };
        static readonly global::System.Type[] ______typeParameters13 = new global::System.Type[] { typeof(global::SoldeZa.API.Models.Trading.SoldeZaSendOrderRequest), typeof(global::System.Threading.CancellationToken) };
        /// <summary>
        /// Names SoldeZaModifyOrderRequest, not its base SoldeZaOrderRequest, because the lookup
        /// compares declared parameter types.
        /// </summary>
        static readonly global::System.Type[] ______typeParameters14 = new global::System.Type[] { typeof(string), typeof(global::SoldeZa.API.Models.Trading.SoldeZaModifyOrderRequest), typeof(global::System.Threading.CancellationToken) };
        static readonly global::System.Type[] ______typeParameters15 = new global::System.Type[] { typeof(string), typeof(global::System.Threading.CancellationToken) };
        static readonly global::System.Type[] ______typeParameters16 = new global::System.Type[] { typeof(string), typeof(global::SoldeZa.API.Models.Trading.SoldeZaClosePositionRequest), typeof(global::System.Threading.CancellationToken) };
        static readonly global::System.Type[] ______typeParameters17 = new global::System.Type[] { typeof(long), typeof(global::System.Threading.CancellationToken) };

        [global::System.Diagnostics.CodeAnalysis.ExcludeFromCodeCoverage]
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::SoldeZa.APIRefitInternalGenerated.Preserve]
        [global::System.Reflection.Obfuscation(Exclude=true)]
        [global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Never)]
        partial class SoldeZaAPIISoldeZaTradingApi
            : SoldeZa.API.ISoldeZaTradingApi
        {
            /// <inheritdoc />
            public global::System.Net.Http.HttpClient Client { get; }
            /// <summary>
            /// Request builder for ISoldeZaTradingApi, set once in the constructor.
            /// </summary>
            readonly global::Refit.IRequestBuilder requestBuilder;

            /// <inheritdoc />
            public SoldeZaAPIISoldeZaTradingApi(global::System.Net.Http.HttpClient client, global::Refit.IRequestBuilder requestBuilder)
            {
                Client = client;
                this.requestBuilder = requestBuilder;
            }

            /// <inheritdoc />
            public async global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.Trading.SoldeZaOrder[]> GetOpenOrdersAsync(global::System.Threading.CancellationToken cancellation)
            {
                // Takes only the token; the reply is an array of SoldeZaOrder.
                var ______arguments = new object[] { cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod("GetOpenOrdersAsync", global::Refit.Implementation.Generated.______typeParameters12);
                return await (global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.Trading.SoldeZaOrder[]>)______func(this.Client, ______arguments).ConfigureAwait(false);
            }

            /// <inheritdoc />
            public async global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.Trading.SoldeZaOrder> SendOrderAsync(global::SoldeZa.API.Models.Trading.SoldeZaSendOrderRequest request, global::System.Threading.CancellationToken cancellation)
            {
                // Passes a SoldeZaSendOrderRequest and awaits the SoldeZaOrder the response
                // yields.
                var ______arguments = new object[] { request, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod("SendOrderAsync", global::Refit.Implementation.Generated.______typeParameters13);
                return await (global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.Trading.SoldeZaOrder>)______func(this.Client, ______arguments).ConfigureAwait(false);
            }

            /// <inheritdoc />
            public async global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.Trading.SoldeZaOrder> ModifyOrderAsync(string orderId, global::SoldeZa.API.Models.Trading.SoldeZaModifyOrderRequest request, global::System.Threading.CancellationToken cancellation)
            {
                // The order id precedes the modify request; Refit maps them as separate arguments
                // by position.
                var ______arguments = new object[] { orderId, request, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod("ModifyOrderAsync", global::Refit.Implementation.Generated.______typeParameters14);
                return await (global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.Trading.SoldeZaOrder>)______func(this.Client, ______arguments).ConfigureAwait(false);
            }

            /// <inheritdoc />
            public async global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.Trading.SoldeZaOrder> CancelOrderAsync(string orderId, global::System.Threading.CancellationToken cancellation)
            {
                // Needs only the order id, yet the call still yields a SoldeZaOrder.
                var ______arguments = new object[] { orderId, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod("CancelOrderAsync", global::Refit.Implementation.Generated.______typeParameters15);
                return await (global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.Trading.SoldeZaOrder>)______func(this.Client, ______arguments).ConfigureAwait(false);
            }

            /// <inheritdoc />
            public async global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.Trading.SoldeZaOrder> ClosePositionAsync(string positionId, global::SoldeZa.API.Models.Trading.SoldeZaClosePositionRequest request, global::System.Threading.CancellationToken cancellation)
            {
                // The order is the position id, then the close request carrying the fraction, then
                // the token.
                var ______arguments = new object[] { positionId, request, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod("ClosePositionAsync", global::Refit.Implementation.Generated.______typeParameters16);
                return await (global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.Trading.SoldeZaOrder>)______func(this.Client, ______arguments).ConfigureAwait(false);
            }

            /// <inheritdoc />
            public async global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.Trading.SoldeZaOrder[]> GetOrderHistoryAsync(long since, global::System.Threading.CancellationToken cancellation)
            {
                // The single long value since comes before the token, matching
                // ______typeParameters17.
                var ______arguments = new object[] { since, cancellation };
                var ______func = requestBuilder.BuildRestResultFuncForMethod("GetOrderHistoryAsync", global::Refit.Implementation.Generated.______typeParameters17);
                return await (global::System.Threading.Tasks.Task<global::SoldeZa.API.Models.Trading.SoldeZaOrder[]>)______func(this.Client, ______arguments).ConfigureAwait(false);
            }
        }
    }
}
namespace SoldeZa.APIRefitInternalGenerated
{
    #pragma warning disable
    /// <summary>
    /// Marker attribute applied to Generated and each nested class. It declares no constructor, so
    /// each use is bare and both public fields keep their default false unless set by name.
    /// </summary>
    [global::System.Diagnostics.CodeAnalysis.ExcludeFromCodeCoverage]
    [global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Never)]
    [global::System.AttributeUsage(
        global::System.AttributeTargets.Class |
        global::System.AttributeTargets.Struct |
        global::System.AttributeTargets.Enum |
        global::System.AttributeTargets.Constructor |
        global::System.AttributeTargets.Method |
        global::System.AttributeTargets.Property |
        global::System.AttributeTargets.Field |
        global::System.AttributeTargets.Event |
        global::System.AttributeTargets.Interface |
        global::System.AttributeTargets.Delegate)]
    sealed class PreserveAttribute : global::System.Attribute
    {
        /// <summary>
        /// Can be set by name in an attribute use, for example [Preserve(AllMembers = true)]; no
        /// use in this file sets it.
        /// </summary>
        public bool AllMembers;

        /// <summary>
        /// Every use in this file leaves it at false.
        /// </summary>
        public bool Conditional;
    }
}

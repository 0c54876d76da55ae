/*
 * Wraps an exchange's request API for spot and margin trading on top of NetVendor. The Get and
 * Cancel methods build named requests and send them through the inherited Request or
 * signAndExecuteRequest calls. They return empty objects or arrays instead of null, and pass the
 * server message back through msg. Replies are parsed in HandleResponse into the typed response
 * each caller is waiting for. Unsolicited channel pushes go through HandleMessage and are raised
 * on the six events, and the GetAll methods walk pages of 200 through GetAllPagedItems.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace CryptoComVendor.v1 {
    internal class CryptoComAPI : NetVendor {
        /// <summary>
        /// Each of these events fires once per element of a pushed data array, synchronously on the
        /// thread that runs HandleMessage, and only for the six channels that Auth subscribes to.
        /// </summary>
        internal event Action<UserBalance> SpotBalanceUpdateReceived;
        internal event Action<UserBalance> MarginBalanceUpdateReceived;
        internal event Action<SpotOrder> SpotOrderUpdateReceived;
        internal event Action<SpotOrderUserTrade> SpotOrderExecutedReceived;
        internal event Action<MarginOrder> MarginOrderUpdateReceived;
        internal event Action<MarginOrderUserTrade> MarginOrderExecutedReceived;
        public CryptoComAPI(string key, string secretKey, eDataType dataType) : base(key, secretKey, dataType) {}
        
        //NetVendor impl
        internal override bool Connect(CancellationToken ct, out string msg) {
            // The base connection is opened first, because Auth sends its request over it.
            var result = base.Connect(ct, out msg);
            // When IsAuthorizedUserAPI is set, both the return value and msg come from Auth alone.
            // The outcome of base.Connect is not consulted here, and Auth is attempted whatever it
            // returned.
            return IsAuthorizedUserAPI ? Auth(ct, out msg) : result;
        }
        
        internal InstrumentsResponse GetCurrencyListSpot(CancellationToken ct, out string msg) {
            var request = new NetRequest { Method = ApiSettings.REQUEST_METHOD_GET_INSTRUMENTS };
            var result = this.Request<InstrumentsResponse>(request, ct);
            msg = result.Message;
            // A null Result becomes a fresh, empty InstrumentsResponse, so callers can read it
            // without a null check; any failure shows only in msg.
            return result.Result ?? new InstrumentsResponse();
        }
        internal MarginInstrumentsResponse GetCurrencyListMargin(CancellationToken ct, out string msg) {
            var request = new NetRequest { Method = ApiSettings.REQUEST_METHOD_GET_MARGIN_INSTRUMENTS };
            var result = this.Request<MarginInstrumentsResponse>(request, ct);
            msg = result.Message;
            // Same null handling as the spot list: an empty MarginInstrumentsResponse is returned,
            // and the message carries the failure.
            return result.Result ?? new MarginInstrumentsResponse();
        }
        internal SpotOrder[] GetSpotOpenOrders(CancellationToken ct, out string msg) {
            // Only page 0 is requested, with a page size of 200, so this returns at most that one
            // page of open orders rather than looping through GetAllPagedItems.
            var request = new NetRequest {
                Method = ApiSettings.REQUEST_METHOD_GET_SPOT_OPEN_ORDERS,
                Params = new Dictionary<string, object> {
                    { ApiSettings.REQUEST_PROPERTY_PAGE_SIZE, 200 },
                    { ApiSettings.REQUEST_PROPERTY_PAGE, 0 },
                }
            };
            var result = this.Request<DataArrayResponse<SpotOrder>>(request, ct);
            msg = result.Message;
            return result.Result?.OrderList ?? new SpotOrder[0];
        }
        internal SpotOrder[] GetSpotOrders(CancellationToken ct, out string msg) {
            // Also fetches only the first page of 200; the reply is read as a data array of
            // SpotOrder, matching the case for this method in HandleResponse.
            var request = new NetRequest {
                Method = ApiSettings.REQUEST_METHOD_GET_SPOT_ORDERS,
                Params = new Dictionary<string, object> {
                    { ApiSettings.REQUEST_PROPERTY_PAGE_SIZE, 200 },
                    { ApiSettings.REQUEST_PROPERTY_PAGE, 0 },
                }
            };
            var result = this.Request<DataArrayResponse<SpotOrder>>(request, ct);
            msg = result.Message;
            return result.Result?.OrderList ?? new SpotOrder[0];
        }
        internal MarginOpenOrder[] GetMarginOpenOrders(CancellationToken ct, out string msg) {
            // Unlike the other calls, this passes a full address built from ApiEndpoints.RestAPI
            // and the method name instead of a NetRequest, and the array is read from Data rather
            // than OrderList.
            var result = this.Request<DataResponse<MarginOpenOrder[]>>(ApiEndpoints.RestAPI + ApiSettings.REQUEST_METHOD_GET_MARGIN_OPEN_ORDERS, ct);
            msg = result.Message;
            return result.Result?.Data ?? new MarginOpenOrder[0];
        }
        internal SpotOrderUserTrade[] GetAllSpotUserTrades(DateTime from, DateTime to, CancellationToken ct, out string msg) {
            int pageSize = 200;
            string pageMsg = string.Empty;
            // pageMsg is captured by the lambda and overwritten on every page. For 450 trades,
            // pages 0 and 1 return 200 each and page 2 returns 50, so the loop stops after three
            // requests.
            var items = GetAllPagedItems((pageNum) => GetSpotUserTrades(from, to, pageSize, pageNum, ct, out pageMsg), pageSize);
            // msg therefore holds the message from the last page requested, not a summary across
            // all pages.
            msg = pageMsg;
            return items;
        }
        internal SpotOrderUserTrade[] GetSpotUserTrades(DateTime from, DateTime to, int pageSize, int pageNum, CancellationToken ct, out string msg) {
            NetMethodParams.GetSpotUserTrades.Validate();
            // The range bounds are sent as Unix milliseconds. The reply type PagedResponse must
            // match the type HandleResponse builds for this method name, or the cast in Request
            // would not line up.
            var result = this.Request<PagedResponse<SpotOrderUserTrade>>(new NetRequest {
                Method = ApiSettings.REQUEST_METHOD_GET_SPOT_USER_TRADES,
                Params = new Dictionary<string, object> {
                    { ApiSettings.REQUEST_PROPERTY_PAGE_SIZE, pageSize },
                    { ApiSettings.REQUEST_PROPERTY_PAGE, pageNum },
                    { ApiSettings.REQUEST_PROPERTY_START_TIME, from.ToUnixMilliseconds() },
                    { ApiSettings.REQUEST_PROPERTY_END_TIME, to.ToUnixMilliseconds() },
                }
            }, ct);
            msg = result.Message;
            // Spot trades are read from TradesList, while margin trades below are read from
            // OrderList, because the two replies are parsed into different response shapes.
            return result.Result?.TradesList ?? new SpotOrderUserTrade[0];
        }
        internal MarginOrderUserTrade[] GetAllMarginUserTrades(DateTime from, DateTime to, CancellationToken ct, out string msg) {
            int pageSize = 200;
            string pageMsg = string.Empty;
            // Same paging pattern as spot trades: 200 per page, and the message comes from the
            // final page fetched.
            var items = GetAllPagedItems((pageNum) => GetMarginUserTrades(from, to, pageSize, pageNum, ct, out pageMsg), pageSize);
            msg = pageMsg;
            return items;
        }
        internal MarginOrderUserTrade[] GetMarginUserTrades(DateTime from, DateTime to, int pageSize, int pageNum, CancellationToken ct, out string msg) {
            NetMethodParams.GetMarginUserTrades.Validate();
            // This reply is parsed as a DataArrayResponse, which again must agree with the case
            // for this method in HandleResponse.
            var result = this.Request<DataArrayResponse<MarginOrderUserTrade>>(new NetRequest {
                Method = ApiSettings.REQUEST_METHOD_GET_MARGIN_USER_TRADES,
                Params = new Dictionary<string, object> {
                    { ApiSettings.REQUEST_PROPERTY_PAGE_SIZE, pageSize },
                    { ApiSettings.REQUEST_PROPERTY_PAGE, pageNum },
                    { ApiSettings.REQUEST_PROPERTY_START_TIME, from.ToUnixMilliseconds() },
                    { ApiSettings.REQUEST_PROPERTY_END_TIME, to.ToUnixMilliseconds() },
                }
            }, ct);
            msg = result.Message;
            return result.Result?.OrderList ?? new MarginOrderUserTrade[0];
        }
        internal SpotOrder[] GetAllSpotOrdersHistory(DateTime from, DateTime to, CancellationToken ct, out string msg) {
            int pageSize = 200;
            string pageMsg = string.Empty;
            // Pages through spot order history in steps of 200 until a short or empty page comes
            // back.
            var items = GetAllPagedItems((pageNum) => GetSpotOrdersHistory(from, to, pageSize, pageNum, ct, out pageMsg), pageSize);
            msg = pageMsg;
            return items;
        }
        internal SpotOrder[] GetSpotOrdersHistory(DateTime from, DateTime to, int pageSize, int pageNum, CancellationToken ct, out string msg) {
            NetMethodParams.GetSpotOrdersHistory.Validate();
            // This method name has no case in HandleResponse, so its reply is parsed by
            // base.HandleResponse.
            var result = this.Request<DataArrayResponse<SpotOrder>>(new NetRequest {
                Method = ApiSettings.REQUEST_METHOD_GET_SPOT_ORDERS_HISTORY,
                Params = new Dictionary<string, object> {
                    { ApiSettings.REQUEST_PROPERTY_PAGE_SIZE, pageSize },
                    { ApiSettings.REQUEST_PROPERTY_PAGE, pageNum },
                    { ApiSettings.REQUEST_PROPERTY_START_TIME, from.ToUnixMilliseconds() },
                    { ApiSettings.REQUEST_PROPERTY_END_TIME, to.ToUnixMilliseconds() },
                }
            }, ct);
            msg = result.Message;
            return result.Result?.OrderList ?? new SpotOrder[0];
        }
        internal MarginOrder[] GetAllMarginOrdersHistory(DateTime from, DateTime to, CancellationToken ct, out string msg) {
            int pageSize = 200;
            string pageMsg = string.Empty;
            // Same paging as the spot history, using the margin history request for each page.
            var items = GetAllPagedItems((pageNum) => GetMarginOrdersHistory(from, to, pageSize, pageNum, ct, out pageMsg), pageSize);
            msg = pageMsg;
            return items;
        }
        internal MarginOrder[] GetMarginOrdersHistory(DateTime from, DateTime to, int pageSize, int pageNum, CancellationToken ct, out string msg) {
            NetMethodParams.GetMarginOrdersHistory.Validate();
            // Like spot history, this reply falls through to base.HandleResponse.
            var result = this.Request<DataArrayResponse<MarginOrder>>(new NetRequest {
                Method = ApiSettings.REQUEST_METHOD_GET_MARGIN_ORDERS_HISTORY,
                Params = new Dictionary<string, object> {
                    { ApiSettings.REQUEST_PROPERTY_PAGE_SIZE, pageSize },
                    { ApiSettings.REQUEST_PROPERTY_PAGE, pageNum },
                    { ApiSettings.REQUEST_PROPERTY_START_TIME, from.ToUnixMilliseconds() },
                    { ApiSettings.REQUEST_PROPERTY_END_TIME, to.ToUnixMilliseconds() },
                }
            }, ct);
            msg = result.Message;
            return result.Result?.OrderList ?? new MarginOrder[0];
        }
        internal CancelOrderResponse CancelSpotOrder(CancelSpotOrderParams p, CancellationToken ct) {
            // One parameter type serves both markets, and IsMarginTradingRequest picks the spot or
            // margin cancel method.
            var result = this.Request<CancelOrderResponse>(new NetRequest<CancelSpotOrderParams> {
                Method = p.IsMarginTradingRequest ? ApiSettings.REQUEST_METHOD_CANCEL_MARGIN_ORDER : ApiSettings.REQUEST_METHOD_CANCEL_SPOT_ORDER,
                Params = p
            }, ct);
            // The server message is copied onto the response whatever the outcome, so callers
            // check Message rather than a null result.
            var response = result.Result ?? new CancelOrderResponse();
            response.Message = result.Message;
            return response;
        }
        internal CancelOrderResponse CancelOrder(CancelAllOrdersParams p, CancellationToken ct) {
            // Goes straight through signAndExecuteRequest, and any reply body is dropped; only the
            // message is returned in a new CancelOrderResponse.
            var result = signAndExecuteRequest(new NetRequest<CancelAllOrdersParams> {
                Method = p.IsMarginTradingRequest ? ApiSettings.REQUEST_METHOD_CANCEL_ALL_MARGIN_ORDERS : ApiSettings.REQUEST_METHOD_CANCEL_ALL_SPOT_ORDERS,
                Params = p
            }, ct);
            return new CancelOrderResponse() { Message = result.Message };
        }
        
        /// <summary>
        /// Maps a reply's method name to the concrete NetResponse type that the matching Request
        /// call expects. Any method not listed is left to base.HandleResponse.
        /// </summary>
        protected override void HandleResponse(NetResponseWaiter waiter, string method, JObject message) {
            switch (method) {
                case ApiSettings.REQUEST_METHOD_GET_INSTRUMENTS:
                    // Response is assigned before isFinish is set, so a waiter that sees the flag
                    // finds the parsed reply already in place.
                    waiter.Response = message.ToObject<NetResponse<InstrumentsResponse>>();
                    waiter.isFinish = true;
                    break;
                case ApiSettings.REQUEST_METHOD_GET_MARGIN_INSTRUMENTS:
                    waiter.Response = message.ToObject<NetResponse<MarginInstrumentsResponse>>();
                    waiter.isFinish = true;
                    break;
                case ApiSettings.REQUEST_METHOD_GET_SPOT_OPEN_ORDERS:
                    waiter.Response = message.ToObject<NetResponse<DataArrayResponse<SpotOrder>>>();
                    waiter.isFinish = true;
                    break;
                case ApiSettings.REQUEST_METHOD_GET_SPOT_ORDERS:
                    waiter.Response = message.ToObject<NetResponse<DataArrayResponse<SpotOrder>>>();
                    waiter.isFinish = true;
                    break;
                case ApiSettings.REQUEST_METHOD_GET_SPOT_USER_TRADES:
                    waiter.Response = message.ToObject<NetResponse<PagedResponse<SpotOrderUserTrade>>>();
                    waiter.isFinish = true;
                    break;
                case ApiSettings.REQUEST_METHOD_GET_MARGIN_USER_TRADES:
                    waiter.Response = message.ToObject<NetResponse<DataArrayResponse<MarginOrderUserTrade>>>();
                    waiter.isFinish = true;
                    break;
                // Spot and margin order history, the cancel methods and auth all arrive here.
                default:
                    base.HandleResponse(waiter, method, message);
                    break;
            }
        }
        
        /// <summary>
        /// Dispatches pushed updates by channel name. Each channel's payload sits under DATA_NODE
        /// as an array, and every element is raised as its own event.
        /// </summary>
        protected override void HandleMessage(string method, JObject message) {
            switch (method) {
                case ApiSettings.DATA_SPOT_CHANNEL_USER_BALANCE:
                    // A missing data node yields null, and then nothing is raised; with no
                    // subscribers, the null-conditional Invoke does nothing.
                    var userBalanceRaw = message.SelectToken(ApiSettings.DATA_NODE)?.ToObject<UserBalance[]>();
                    if(userBalanceRaw != null)
                        foreach(var ub in userBalanceRaw)
                            SpotBalanceUpdateReceived?.Invoke(ub);
                break;
                case ApiSettings.DATA_MARGIN_CHANNEL_USER_BALANCE:
                    var marginBalanceRaw = message.SelectToken(ApiSettings.DATA_NODE)?.ToObject<UserBalance[]>();
                    if(marginBalanceRaw != null)
                        foreach(var mb in marginBalanceRaw)
                            MarginBalanceUpdateReceived?.Invoke(mb);
                break;
                case ApiSettings.DATA_SPOT_CHANNEL_USER_ORDER:
                    var spotOrders = message.SelectToken(ApiSettings.DATA_NODE)?.ToObject<SpotOrder[]>();
                    if(spotOrders != null)
                        foreach(var so in spotOrders)
                            SpotOrderUpdateReceived?.Invoke(so);
                    break;
                case ApiSettings.DATA_SPOT_CHANNEL_USER_TRADE:
                    var spotTrades = message.SelectToken(ApiSettings.DATA_NODE)?.ToObject<SpotOrderUserTrade[]>();
                    if(spotTrades != null)
                        foreach(var st in spotTrades)
                            SpotOrderExecutedReceived?.Invoke(st);
                    break;
                case ApiSettings.DATA_MARGIN_CHANNEL_USER_ORDER:
                    var orders = message.SelectToken(ApiSettings.DATA_NODE)?.ToObject<MarginOrder[]>();
                    if(orders != null)
                        foreach(var o in orders)
                            MarginOrderUpdateReceived?.Invoke(o);
                    break;
                case ApiSettings.DATA_MARGIN_CHANNEL_USER_TRADE:
                    var marginTrades = message.SelectToken(ApiSettings.DATA_NODE)?.ToObject<MarginOrderUserTrade[]>();
                    if(marginTrades != null)
                        foreach(var mt in marginTrades)
                            MarginOrderExecutedReceived?.Invoke(mt);
                    break;
                default:
                    base.HandleMessage(method, message);
                    break;
            }
        }
        
        //Authentication method
        private bool Auth(CancellationToken ct, out string msg) {
            // The auth request also carries the channel list to subscribe to. These are exactly
            // the six channels HandleMessage dispatches, so a channel added there must be added
            // here as well.
            var request = new NetRequest<WSAuth>() {
                Method = ApiSettings.REQUEST_METHOD_AUTH,
                Params = new WSAuth() {
                    Channels = new [] {
                        ApiSettings.DATA_SPOT_CHANNEL_USER_BALANCE,
                        ApiSettings.DATA_MARGIN_CHANNEL_USER_BALANCE,
                        ApiSettings.DATA_SPOT_CHANNEL_USER_ORDER,
                        ApiSettings.DATA_MARGIN_CHANNEL_USER_ORDER,
                        ApiSettings.DATA_SPOT_CHANNEL_USER_TRADE,
                        ApiSettings.DATA_MARGIN_CHANNEL_USER_TRADE
                    }
                }
            };
            // Auth is signed with the key pair passed to the constructor through the base class.
            var result = signAndExecuteRequest(request, ct);
            msg = result.Message;
            // The result depends on IsSuccess, and msg carries the server text for the caller of
            // Connect.
            return result.IsSuccess;
        }
        
        //Function to break non-limited request
        private T[] GetAllPagedItems<T>(Func<int, T[]> itemsFetcher, int pageSize) {
            int pageNum = 0;
            var items = new List<T>(); 
            var morePages = true;
            while(morePages) {
                // A null fetcher is treated as an empty first page, so the result is an empty
                // array.
                var currentPage = itemsFetcher == null ? null : itemsFetcher(pageNum);
                // A null or empty page ends the loop without adding anything. With exactly 400
                // items, a third request returns empty and stops here.
                if(currentPage == null || currentPage.Length == 0)
                    break;
                items.AddRange(currentPage);
                // A page shorter than pageSize is taken as the last one, which saves one request
                // compared with waiting for an empty page.
                if(currentPage.Length != pageSize)
                    break;
                pageNum++;
            }
            return items.ToArray();
        }
    }
}

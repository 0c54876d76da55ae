/*
 * Places a group of orders as one OCO list or as a bracket-style OCA list, and rejects any group
 * whose members carry stop-loss or take-profit items. All members share one request id as their
 * Context, and a single ResponseWaiter kept under that id in responcesCache receives the reply.
 * The call blocks up to 30 seconds and reports success only if a non-null response arrives.
 */
using com.prideren.rapi;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using WeltenoVendor.OrderTypes;
using WeltenoVendor.Extensions;

namespace WeltenoVendor
{
    public sealed partial class WeltenoVendor
    {
        public override TradingOperationResult PlaceMultiOrder(PlaceMultiOrderOrderRequestParameters parameters)
        {
            if (parameters.OrderParameters.Any(x => x.StopLossItems.Any() || x.TakeProfitItems.Any()))
                return TradingOperationResult.CreateError(parameters.RequestId, "SL/TP not allowed for group orders");

            ResponseWaiter<string> response = new(Interlocked.Increment(ref this.requestId));

            switch (parameters.GroupOrderType)
            {
                case GroupOrderType.OCO:
                    {
                        try
                        {
                            // Every OrderParams is built before the waiter is cached or anything
                            // is sent. A bad symbol, account, route, side, duration or type in any
                            // member throws here, nothing is sent, and the exception message
                            // becomes the error.
                            ReadOnlyCollection<OrderParams> oco = parameters.OrderParameters
                                .Select(x => this.CreateOrderParams(x, response.RequestId)).ToList().AsReadOnly();

                            this.responcesCache[response.RequestId] = response;

                            lock (this.tradingOperationLocker)
                                this.oEngine.sendOrderList(oco);
                        }
                        catch (Exception ex)
                        {
                            return TradingOperationResult.CreateError(parameters.RequestId, ex.Message);
                        }
                    }
                    break;
                case GroupOrderType.Bracket:
                    {
                        try
                        {
                            ReadOnlyCollection<OrderParams> oco = parameters.OrderParameters
                                .Select(x => this.CreateOrderParams(x, response.RequestId)).ToList().AsReadOnly();

                            this.responcesCache[response.RequestId] = response;

                            lock (this.tradingOperationLocker)
                                this.oEngine.sendOcaList(Constants.ORDER_OPERATION_TYPE_FOCCA, oco);
                        }
                        catch (Exception ex)
                        {
                            return TradingOperationResult.CreateError(parameters.RequestId, ex.Message);
                        }
                    }
                    break;
                // Any group type other than OCO and Bracket is refused.
                default:
                    return TradingOperationResult.CreateError(parameters.RequestId, "Not supported group type");
            }
            bool success = response.WaitForResponse(TimeSpan.FromSeconds(30), parameters.CancellationToken);

            this.responcesCache.TryRemove(response.RequestId, out _);

            // After a timeout or a null response the state on the server is unknown, so the error
            // asks for a reconnection instead of reporting a plain failure.
            if (!success || response.Response == null)
            {
                return TradingOperationResult.CreateError(
                    parameters.RequestId,
                    "Critical error: The platform did not receive a response from the Welteno server to place an order request. " +
                    "This may indicate there are problems on the server side at the moment." +
                    " We don't know whether the order was actually placed on the server." +
                    " We highly recommend making a reconnection to get the actual state of your trading portfolio and inform your broker about this issue.");
            }

            return TradingOperationResult.CreateSuccess(parameters.RequestId);
        }
    }
}

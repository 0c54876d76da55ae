using System;

using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.LadderView
{
    /// <summary>
    /// Set of methods for getting parameters for placing order and getting current position parameters. In the current project intended to be implemented by Trader Panel.
    /// </summary>
    public interface IGetOrderParameters
    {
        /// <summary>
        /// Returns current parameters for order request.
        /// </summary>
        PlaceOrderRequestParameters CurrentPlaceOrderParameters(OrderType orderType = null);

        /// <summary>
        /// Starts visual trading process.
        /// </summary>
        /// <param name="parentOrder">Parent order.</param>
        /// <param name="tradingOperation">Trading operation.</param>
        /// <param name="tradingOperationValues">Trading operation values.</param>
        void ChartVisualTrading(IOrder parentOrder, ChartTradingOperation tradingOperation, ChartTradingOperationValues tradingOperationValues = null);

        /// <summary>
        /// Sender Object
        /// </summary>
        string SendingSource { get; }
        /// <summary>
        /// Adds new order requested.
        /// </summary>
        bool TryPlaceOrder(OrderRequestParameters requestParameters, System.Action onSuccessCallback = null);
    }
}

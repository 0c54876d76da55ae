/*
 * Builds the Binance new-order query parameters used to close a position. Symbol and order type
 * are copied from the close parameters, the close price is sent as StopPrice, and ClosePosition is
 * set to true. Side, position side and working type are chosen from the parameters, the cached
 * netting type and the vendor settings. Each call requests a new client order id for this vendor,
 * and Create is virtual so derived workers can adjust the result.
 */
using BinanceVendor.Models;
using BinanceAPI.Enums;
using BinanceAPI.QueryParams;
using 낙;

using Side = TradingPlatform.BusinessLayer.Side;
using NettingType = TradingPlatform.BusinessLayer.NettingType;

namespace BinanceVendor.Business.Factories.Workers
{
    internal class BinanceCloseOrderWorker : IBinanceFactoryWorker<BinanceCloseOrderParameters, BinanceNewOrderQueryParams>
    {
        /// <summary>
        /// Private protected so that derived workers in this assembly can read the cache and
        /// settings from the same context.
        /// </summary>
        private protected readonly VendorContext vendor;

        public BinanceCloseOrderWorker(VendorContext vendor) => this.vendor = vendor;

        /// <summary>
        /// Side and position side both follow parameters.Side; when NettingType is OnePosition a single fixed
        /// position side is used instead.
        /// </summary>
        public virtual BinanceNewOrderQueryParams Create(BinanceCloseOrderParameters parameters) => new BinanceNewOrderQueryParams
        {
            Symbol = parameters.Symbol,
            Side = parameters.Side == Side.Buy ? a.co.낒낮() : a.co.낭냆(),
            TimeInForce = a.co.낭냖(),
            ClosePosition = true,
            PositionSide = vendor.Cache.NettingType == NettingType.OnePosition ? a.co.낭낽() : parameters.Side == Side.Buy ? a.co.낭낦() : a.co.낭낸(),
            OrderType = parameters.OrderType,
            WorkingType = vendor.Settings.SlTpTriggerPrice == PnlCalculationPrice.낒냰낾 ? a.co.넍() : a.co.낒냩(),
            StopPrice = parameters.Price,
            NewClientOrderId = BinanceBrokerIdManager.Current.CreateClientOrderId(vendor.VendorName, string.Empty)
        };
    }
}

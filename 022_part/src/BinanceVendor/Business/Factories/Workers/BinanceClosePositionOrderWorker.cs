/*
 * Turns the base close order into a quantity-based close. It replaces the time in force, sends the
 * absolute quantity, clears ClosePosition and, only under one-position netting, sets ReduceOnly.
 */
using BinanceVendor.Models;
using BinanceAPI.QueryParams;
using System;
using 낙;

using NettingType = TradingPlatform.BusinessLayer.NettingType;

namespace BinanceVendor.Business.Factories.Workers
{
    internal class BinanceClosePositionOrderWorker : BinanceCloseOrderWorker
    {
        public BinanceClosePositionOrderWorker(VendorContext vendor) : base(vendor)
        {
        }

        public override BinanceNewOrderQueryParams Create(BinanceCloseOrderParameters parameters)
        {
            var p = base.Create(parameters);
            p.TimeInForce = a.co.낭냮();
            // Direction already comes from Side, so a signed quantity such as -0.5 is sent as 0.5.
            p.Quantity = Math.Abs(parameters.Quantity);
            // Cleared because this order closes by an explicit Quantity instead of the whole
            // position.
            p.ClosePosition = null;

            if (vendor.Cache.NettingType == NettingType.OnePosition)
                p.ReduceOnly = true;

            return p;
        }
    }
}

/*
 * Holds the current funding rate and next funding time of one contract and reports when a streamed
 * funding record changes them. Update(FundingContract) seeds both values and sets forceChanged, so
 * the next accepted Update(IFundingRecord) returns true even when the record matches what is
 * stored. That overload merges the record field by field and returns whether anything changed.
 */
using System;
using 냬;
using 납;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using Newtonsoft.Json;

namespace KuCoinVendor.API.DerivativeExchange
{
    internal class DerivativeFundingRate : IFundingRecord
    {
        private double? fundingRate;
        private DateTime? nextFundingTime;
        public double? FundingRate
        {
            get { return fundingRate; }
        }
        public DateTime? NextFundingTime
        {
            get { return nextFundingTime; }
        }
        private DateTime time;
        public DateTime Time { get { return time; } }
        /// <summary>
        /// Valid only once a next funding time is known; seeding from a contract can leave it null.
        /// </summary>
        public bool IsValid { get { return this.NextFundingTime.HasValue; } }

        public bool forceChanged;
        public void Update(FundingContract product)
        {
            // A missing funding rate is stored as 0, so after seeding the rate always has a value.
            fundingRate = product.FundingRate.GetValueOrDefault();
            nextFundingTime = product.NextFundingTime;
            forceChanged = true;
        }

        public bool Update(IFundingRecord update)
        {
            // An invalid record is rejected before forceChanged is read, so a pending forced
            // change survives until a valid record arrives.
            if (!update.IsValid)
            {
                return false;
            }
            bool changed = false;
            var FundingRate = update.FundingRate;
            if (FundingRate.HasValue)
            {
                FundingRate = fundingRate;
                double value = update.FundingRate.Value;
                // Changed when nothing was stored yet or the value differs: with 0.0001 stored, an
                // incoming 0.0002 is stored and reported as a change.
                if (!(FundingRate.GetValueOrDefault() == value & FundingRate.HasValue))
                {
                    fundingRate = update.FundingRate.Value;
                    changed = true;
                }
            }
            // A forced change is reported whatever changed; the funding time is taken all the same.
            if (forceChanged)
            {
                forceChanged = false;
                changed = true;
            }
            {
                DateTime? NextFundingTime = update.NextFundingTime;
                if (NextFundingTime.HasValue)
                {
                    NextFundingTime = nextFundingTime;
                    DateTime value = update.NextFundingTime.Value;
                    if (NextFundingTime.HasValue ? (NextFundingTime.GetValueOrDefault() != value) : true)
                    {
                        nextFundingTime = update.NextFundingTime.Value;
                        changed = true;
                    }
                }
            }
            return changed;
        }
    }
}

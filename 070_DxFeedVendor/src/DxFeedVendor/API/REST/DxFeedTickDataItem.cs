/*
 * Holds one tick row and decodes bits of its integer flags. Setting Flags caches the value's
 * binary digits as text. IsValidTrade and AggressorFlag read characters counted from the end of
 * that text, so character Length-1 is the lowest bit.
 */
using DxFeedVendor.API.Models;
using System;

namespace DxFeedVendor.API.REST
{
    internal class DxFeedTickDataItem : IDxFeedTickDataItem, IDxFeedByuerSellerDataItem
    {
        private const char ON_BIT = '1';
        private const char OFF_BIT = '0';

        private int? flags = null;
        internal string binaryFlagStr;

        public string EventSymbol { get; set; }
        public DateTime Time { get; set; }
        public string ExchangeCode { get; set; }
        public double Price { get; set; }
        public double Size { get; set; }
        public double? BidPrice { get; set; }
        public double? AskPrice { get; set; }
        public string SaleConditions { get; set; }
        public int? Flags
        {
            get => this.flags;
            set
            {
                this.flags = value;
                // The cached digit string has no leading zeros, so high bits that are zero are
                // absent; the getters treat absent bits as off.
                if (value.HasValue)
                    this.binaryFlagStr = Convert.ToString(flags.Value, 2);
            }
        }

        public string Buyer { get; set; }
        public string Seller { get; set; }
        public bool IsValidTrade
        {
            get
            {
                // Reads the bit with value 4. Example: Flags 36 is 100100, whose third character
                // from the end is 1, so the trade is valid; Flags 3 (11) is too short and gives
                // false.
                return this.binaryFlagStr == null || this.binaryFlagStr.Length < 3
                    ? false
                    : this.binaryFlagStr[this.binaryFlagStr.Length - 3] == ON_BIT;
            }
        }

        public DxFeedAggressorFlag AggressorFlag
        {
            get
            {
                if (this.binaryFlagStr == null)
                {
                    return DxFeedAggressorFlag.Unknown;
                }

                // bit7 is the bit with value 32 and bit8 the bit with value 64. Example: 36
                // (100100) has the 32 bit on and no 64 bit, so the aggressor is Buy; 64 (1000000)
                // gives Sell; both on or both off give Unknown.
                var bit7 = this.binaryFlagStr.Length >= 6 ? this.binaryFlagStr[this.binaryFlagStr.Length - 6] : OFF_BIT;
                var bit8 = this.binaryFlagStr.Length >= 7 ? this.binaryFlagStr[this.binaryFlagStr.Length - 7] : OFF_BIT;

                if (bit8 == OFF_BIT && bit7 == ON_BIT)
                {
                    return DxFeedAggressorFlag.Buy;
                }
                if (bit8 == ON_BIT && bit7 == OFF_BIT)
                {
                    return DxFeedAggressorFlag.Sell;
                }

                return DxFeedAggressorFlag.Unknown;
            }
        }

        /// <summary>
        /// Always null for this item type.
        /// </summary>
        public double? OpenInterest => null;
    }
}

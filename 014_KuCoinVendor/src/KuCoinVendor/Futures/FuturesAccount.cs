/*
 * Holds one futures account's identity and its USD totals, and turns them into platform account
 * and asset messages. TotalBalance adds the spot and derivative totals each time it is read, so
 * CreateMessageAccount reports whatever totals were set before it is called. Both message builders
 * take the asset id from AssetHelper.GetUsdAssetId, and the account is given per-node netting.
 */
using KuCoinVendor.Common;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace KuCoinVendor.Futures
{
    internal class FuturesAccount
    {
        private const string UsdBalanceKey = "USD_balance";

        private string id;
        /// <summary>
        /// Id of account
        /// </summary>
        public string Id
        {
            get { return id; }
            // The Id and Name setters are internal, so only code in this assembly can assign them,
            // while the two USD totals can be set publicly.
            internal set { id = value; }
        }

        private string name;
        /// <summary>
        /// Name of account
        /// </summary>
        public string Name
        {
            get { return name; }
            internal set { name = value; }
        }

        private double spotTotalInUSD;
        public double SpotTotalInUSD
        {
            get
            {
                return spotTotalInUSD;
            }
            set
            {
                spotTotalInUSD = value;
            }
        }

        private double derivativeTotalInUSD;
        public double DerivativeTotalInUSD
        {
            get
            {
                return derivativeTotalInUSD;
            }
            set
            {
                derivativeTotalInUSD = value;
            }
        }

        /// <summary>
        /// Computed on every read and never stored: a spot total of 120.5 plus a derivative total
        /// of 79.5 gives 200, and changing either total changes the result at once.
        /// </summary>
        public double TotalBalance => SpotTotalInUSD + DerivativeTotalInUSD;

        internal MessageCryptoAccount CreateMessageAccount()
        {
            MessageCryptoAccount obj = new MessageCryptoAccount
            {
                AccountId = Id,
                AccountName = Name,
                NettingType = NettingType.PerNode,
                AssetId = AssetHelper.GetUsdAssetId(),
                Balance = TotalBalance
            };
            return obj;
        }

        internal MessageAsset CreateMessageAsset()
        {
            return new MessageAsset
            {
                Id = AssetHelper.GetUsdAssetId(),
                Name = AssetHelper.GetUsdAssetName(),
                MinimumChange = 1e-08
            };
        }
    }
}

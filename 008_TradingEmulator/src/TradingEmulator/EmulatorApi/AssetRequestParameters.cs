/*
 * Abstract parameter types for asset requests that carry an amount, an asset id and an account id;
 * the deposit and withdrawal types add nothing.
 */
using TradingPlatform.BusinessLayer;

namespace TradingEmulator.EmulatorApi
{
	internal abstract class AssetRequestParameters : RequestParameters
	{
		public double Amount { get; set; }

		public string AssetId { get; set; }

		public string AccountId { get; set; }

		protected AssetRequestParameters()
		{
		}
	}

	internal abstract class DepositRequestParameters : AssetRequestParameters
	{
	}

	internal abstract class WithdrawalRequestParameters : AssetRequestParameters
	{
	}
}

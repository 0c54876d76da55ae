/*
 * Wraps the platform's ResponseWaiter for Crypto.com responses, passing the request id through to
 * the base.
 */
namespace CryptoComVendor.API.Common
{
	using TradingPlatform.BusinessLayer.Integration;

	internal class CryptoComResponseWaiter : ResponseWaiter<CryptoComResponse>
	{
		public CryptoComResponseWaiter(long requestId)
			: base(requestId)
		{
		}
	}
}

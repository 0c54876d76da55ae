/*
 * Fetches the account balance through the injected API with a ten-second timeout on each timer
 * tick, then raises one of two events: the error text when the call reports a failure, otherwise
 * the trading account it returned.
 */
using System;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using Utils;
using Array = System.Array;

namespace IntegrationVendorXyz
{
	class Execution : Integration
	{
		private readonly WooXApi _api;

		internal event Action<string> OnUpdateAccountBalancesAction;
		internal event Action<TradingAccount> OnTradingAccountAction;

		public Execution(WooXApi api)
		{
			this._api = api;
		}
		protected override void OnUpdateAccountBalancesTimer()
		{
			using (CancellationTokenSource cancelationSource = new CancellationTokenSource(TimeSpan.FromSeconds(10)))
			{
				var trading = this._api.GetBalanceInfo(cancelationSource.Token, out var txtError);
				// Any non-empty error text wins, so the account is not raised on that tick.
				if (!string.IsNullOrEmpty(txtError))
				{
					this.OnUpdateAccountBalancesAction?.Invoke(txtError);
					return;
				}
				this.OnTradingAccountAction?.Invoke(trading);
			}
		}
	}
}

// The base of the part's vendors (BitfinexVendor.BitfinexInternalVendor), absent from the repository: written from
// what BitfinexMarketDataVendor uses of it. Connect builds the API object from the connection's settings ("REST URL",
// "WS URL"; empty: the exchange's public hosts) and opens the public stream; reLoad runs a request with retries;
// CallbackFirstData is called when a subscription's first (snapshot) data comes in.
using Bitfinex.API.Abstractions;
using Bitfinex.API.Models;
using BitfinexVendor.Misc;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace BitfinexVendor
{
    internal abstract class BitfinexInternalVendor : Vendor
    {
        private const int LOAD_ATTEMPTS = 3;

        /// <summary>The pause before a request is tried again (a failed connection; the rate limit where waited for).</summary>
        internal static TimeSpan RetryDelay = TimeSpan.FromSeconds(1);

        private CancellationTokenSource globalCancellation = new();

        protected BitfinexApi Api { get; private set; }

        protected BitfinexContext Context { get; } = new();

        /// <summary>Cancelled when the vendor disconnects.</summary>
        protected CancellationToken GlobalCancellation => globalCancellation.Token;

        public override ConnectionResult Connect(ConnectRequestParameters parameters)
        {
            var settings = parameters.ConnectionSettings ?? new List<SettingItem>();
            var restUrl = settings.GetValueOrDefault<string>(null, Constants.SETTING_REST_URL);
            var webSocketUrl = settings.GetValueOrDefault<string>(null, Constants.SETTING_WS_URL);

            globalCancellation = new CancellationTokenSource();
            Api = new BitfinexApi(string.IsNullOrEmpty(restUrl) ? Constants.DEFAULT_REST_URL : restUrl,
                string.IsNullOrEmpty(webSocketUrl) ? Constants.DEFAULT_WS_URL : webSocketUrl);
            Api.PublicWebSocketApi.NewData += onFirstData;

            if (Api.PublicWebSocketApi.Connect(parameters.CancellationToken, out var message))
                return ConnectionResult.CreateSuccess();

            return parameters.CancellationToken.IsCancellationRequested
                ? ConnectionResult.CreateCancelled(Localization.Cancelled)
                : ConnectionResult.CreateFail(message);
        }

        public override void Disconnect()
        {
            globalCancellation.Cancel();
            if (Api != null)
            {
                Api.PublicWebSocketApi.NewData -= onFirstData;
                Api.Dispose();
            }

            base.Disconnect();
        }

        /// <summary>Called when a subscription's first data (its snapshot) comes in.</summary>
        private protected virtual void CallbackFirstData()
        {
        }

        /// <summary>
        /// Runs a request: a failed connection is tried again (up to three times), the exchange's rate limit only
        /// where waitOnRateLimit. On failure the message holds the error and the result is the default (null); a
        /// cancelled request gives the default without a message. logErrors also writes failures to the log.
        /// </summary>
        protected T reLoad<T>(Func<T> load, CancellationToken cancellation, out string message, bool logErrors = false,
            bool waitOnRateLimit = false)
        {
            message = null;
            for (var attempt = 1; ; attempt++)
            {
                if (cancellation.IsCancellationRequested)
                    return default;

                try
                {
                    return load();
                }
                catch (Exception) when (cancellation.IsCancellationRequested)
                {
                    return default;
                }
                catch (BitfinexRateLimitException) when (waitOnRateLimit && attempt < LOAD_ATTEMPTS)
                {
                }
                catch (Exception ex) when (ex is HttpRequestException && attempt < LOAD_ATTEMPTS)
                {
                }
                catch (Exception ex)
                {
                    message = ex.GetFullMessageRecursive();
                    if (logErrors)
                        Core.Instance.Loggers.Log(ex, Localization.VendorName, LoggingLevel.Error);
                    return default;
                }

                cancellation.WaitHandle.WaitOne(RetryDelay);
            }
        }

        private void onFirstData(object sender, BitfinexEventArgs e)
        {
            if (e.IsSnapshotData)
                CallbackFirstData();
        }
    }
}

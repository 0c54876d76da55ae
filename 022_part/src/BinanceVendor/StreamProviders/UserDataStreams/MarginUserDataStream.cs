/*
 * Keeps a margin user data stream open with a listen token that it creates and renews itself.
 * Start and Connect both go through Receive, which requests a token, records its expiry,
 * subscribes and blocks until the subscription is confirmed. Connect renews only near expiry and
 * turns failures into a BinanceError. Stop unsubscribes the last token, or does nothing if none
 * was obtained.
 */
using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models;
using BinanceAPI.Models.Trading;
using StreamConnectionManager.Models;
using TradingPlatform.BusinessLayer;
using 낙;

namespace BinanceVendor.StreamProviders.UserDataStreams;

/// <summary>
/// Отвечает за получение потока пользовательских данных через websocket с биржи.
/// </summary>
internal class MarginUserDataStream : UserDataStreamBase
{
	private readonly IBinanceMarginTradingClient _bm;
	private readonly StreamConnectionManagerConfig _cm;
	private BinanceListenToken? _token;
	private DateTime _expirationTime;

	public MarginUserDataStream(IBinanceMarginTradingClient trading, StreamConnectionManagerConfig connectionManagerConfig)
	{
		this._bm = trading;
		this._cm = connectionManagerConfig;
	}

	/// <inheritdoc />
	public override StreamConnectionManagerConfig CreateConfig(CancellationToken cancellationToken)
	{
		return this._cm;
	}

	public override void Start(CancellationToken cancellationToken)
	{
		Receive(cancellationToken);
	}

	public override void Stop()
	{
		if (string.IsNullOrEmpty(_token?.Token))
		{
			return;
		}

		var listenTokenStream = new StreamMetadata { Name = _token.Token, Topic = a.co.냎냼() };
		UnsubscribeStreamsAction!(new[] { listenTokenStream }, null);
	}
	public override void Connect(CancellationToken cancellationToken, out BinanceError? error)
	{
		try
		{
			error = null;
			// Example: with the expiry 40 minutes ahead the token is renewed; with it 90 minutes
			// ahead, or with no recorded expiry, Connect returns with no error.
			var now = Core.Instance.TimeUtils.DateTimeUtcNow;

			//Токен обновляется, только если известно время его истечения и до него осталось меньше часа
			if (this._expirationTime == default || this._expirationTime - now >= TimeSpan.FromHours(1))
				return;

			this.Receive(cancellationToken);
		}
		catch (Exception exception)
		{
			error = new BinanceError
			{
				Message = exception.GetFullMessageRecursive(),
			};
		}
	}

	private void Receive(CancellationToken cancellationToken)
	{
		var signal = new ManualResetEventSlim();
		// Cleared first, so a failed request or a token without an expiry leaves Connect never
		// renewing on its own.
		this._expirationTime = default;
		this._token = BinanceResponseExtensions.GetResult(this._bm.CreateListenTokenAsync(BinanceRequestPriority.None, cancellationToken), out var error);

		if (error != null)
		{
			throw new InvalidOperationException(error.ToString());
		}

		if (string.IsNullOrEmpty(this._token?.Token))
		{
			throw new InvalidOperationException(a.co.냎냠());
		}

		// A zero expiry is treated as unknown; otherwise the Unix milliseconds become a DateTime.
		if (this._token.ExpirationTime != default(long))
		{
			this._expirationTime = this._token.ExpirationTime.AsUnixMillisecondsToDateTime();
		}

		var listenTokenStream = new StreamMetadata { Name = this._token.Token, Topic = a.co.냎냼() };

		SubscribeStreamsAction!(new[] { listenTokenStream }, () => signal.Set());
		signal.Wait(cancellationToken);
	}

}

/*
 * Subscribes to the user data stream named by the cached listen key and keeps that key alive.
 * Start subscribes and blocks until the subscription callback fires or the token is cancelled.
 * Stop unsubscribes and, if the settings ask for it, closes the key on the exchange. Connect pings
 * the key and reports any error through its out parameter.
 */
using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models;
using StreamConnectionManager.Models;
using 낙;

namespace BinanceVendor.StreamProviders.UserDataStreams;

/// <summary>
/// Отвечает за получение потока пользовательских данных через websocket с биржи.
/// </summary>
internal abstract class ListenKeyUserDataStream : UserDataStreamBase
{
	private readonly IBinanceTradingClient _tradingClient;
	private readonly VendorContext _context;
	private readonly StreamConnectionManagerConfig _connectionManagerConfig;

	public ListenKeyUserDataStream(IBinanceTradingClient tradingClient, VendorContext context, StreamConnectionManagerConfig connectionManagerConfig)
	{
		this._tradingClient = tradingClient;
		this._context = context;
		this._connectionManagerConfig = connectionManagerConfig;
	}

	public override void Start(CancellationToken cancellationToken)
	{
		var signal = new ManualResetEventSlim();
		// The listen key must already be cached, because a null key throws here.
		var listenTokenStream = new StreamMetadata { Name = this._context.Cache.ListenKey!.Value, Topic = a.co.냎냼() };
		SubscribeStreamsAction!(new[] { listenTokenStream }, () => signal.Set());

		signal.Wait(cancellationToken);
	}

	/// <inheritdoc />
	public override void Stop()
	{
		if (this._context.Cache.ListenKey == null)
		{
			return;
		}

		var listenTokenStream = new StreamMetadata { Name = this._context.Cache.ListenKey.Value, Topic = a.co.냎냼() };
		UnsubscribeStreamsAction!(new[] { listenTokenStream }, null);


		// The close request is started but not awaited, so Stop returns without waiting for the
		// exchange's reply.
		if (this._context.Settings.CloseListenKeyOnDisconnect)
		{
			_tradingClient.CloseListenKeyAsync(this._context.Cache.ListenKey.Value, BinanceRequestPriority.None, CancellationToken.None);
		}
	}

	public override void Connect(CancellationToken cancellationToken, out BinanceError? error)
	{
		// The key is read with a null check, so a missing key is passed on to the ping rather than
		// rejected here.
		BinanceResponseExtensions.GetResult<object>(this._tradingClient.PingListenKeyAsync(this._context.Cache.ListenKey?.Value, BinanceRequestPriority.Level1, cancellationToken), out error);
	}

}

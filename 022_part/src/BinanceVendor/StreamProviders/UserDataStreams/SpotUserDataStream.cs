using BinanceAPI.Models;
using StreamConnectionManager.Models;
using 낙;

namespace BinanceVendor.StreamProviders.UserDataStreams;

/// <summary>
/// Используется для SPOT аккаунта.
/// Отвечает за получение потока пользовательских данных через websocket с биржи.
/// Использует прямое соединение, в отличии от <see cref="MarginUserDataStream"/>
/// </summary>
internal class SpotUserDataStream : UserDataStreamBase
{
	private readonly VendorContext _context;
	private readonly StreamConnectionManagerConfig _connectionManagerConfig;

	/// <inheritdoc />
	public SpotUserDataStream(VendorContext context, StreamConnectionManagerConfig connectionManagerConfig)
	{
		this._context = context;
		this._connectionManagerConfig = connectionManagerConfig;
	}

	/// <inheritdoc />
	public override StreamConnectionManagerConfig CreateConfig(CancellationToken cancellationToken)
	{
		return _connectionManagerConfig;
	}

	/// <inheritdoc />
	public override void Start(CancellationToken cancellationToken)
	{
		// This blocks until the subscription is confirmed or the token is cancelled.
		var signal = new ManualResetEventSlim();

		//NOTE: В отличии от UmCurrent и CmCurrent СПОТ не принимает listenToken, поэтому я использовал ApiKey (Куда его по факту и отправляется)
		//https://github.com/binance/binance-spot-api-docs/blob/master/user-data-stream.md#user-data-stream-requests
		var listenTokenStream = new StreamMetadata { Name = this._context.ConnectionSettings.ApiKey };
		SubscribeStreamsAction!(new[] { listenTokenStream }, () => signal.Set());

		signal.Wait(cancellationToken);
	}

	public override void Stop()
	{
		//NOTE: В отличии от UmCurrent и CmCurrent СПОТ не принимает listenToken, поэтому я использовал ApiKey (Куда его по факту и отправляется)
		//https://github.com/binance/binance-spot-api-docs/blob/master/user-data-stream.md#user-data-stream-requests
		var listenTokenStream = new StreamMetadata { Name = this._context.ConnectionSettings.ApiKey };
		// This must build the same name as the subscribe call so the matching stream is removed.
		UnsubscribeStreamsAction!(new[] { listenTokenStream }, null);
	}

	/// <summary>
	/// There is no token to keep alive, so the connection check always reports no error.
	/// </summary>
	public override void Connect(CancellationToken cancellationToken, out BinanceError? error)
	{
		error = null;
	}
}

using BinanceAPI.Models;
using StreamConnectionManager.Models;
using 낙;

namespace BinanceVendor.StreamProviders.UserDataStreams;

/// <summary>
/// Базовый класс для потоков данных об обновлениях пользовательских данных.
/// </summary>
internal abstract class UserDataStreamBase : IBinanceStreamConnection
{
	#region Construnctor and destructor

	/// <summary>
	/// The base class only holds the subscribe and unsubscribe actions. Subclasses decide which
	/// stream name to use and how the connection is checked.
	/// </summary>
	protected UserDataStreamBase()
	{
	}

	#endregion

	/// <summary>Метод подписки на поток информации.</summary>
	public Action<StreamMetadata[], Action?>? SubscribeStreamsAction { get; set; }

	/// <summary>Метод отписки от потока информации.</summary>
	public Action<StreamMetadata[], Action?>? UnsubscribeStreamsAction { get; set; }

	#region Implementation of abstract members.
	public abstract StreamConnectionManagerConfig CreateConfig(CancellationToken cancellationToken);

	/// <summary>
	/// Подписывается на поток через SubscribeStreamsAction.
	/// </summary>
	public abstract void Start(CancellationToken cancellationToken);

	/// <summary>
	/// Вызывается при закрытии потока.
	/// </summary>
	public abstract void Stop();

	/// <summary>
	/// Проверка соединения на текущий момент.
	/// </summary>
	public abstract void Connect(CancellationToken cancellationToken, out BinanceError? error);
	#endregion
}

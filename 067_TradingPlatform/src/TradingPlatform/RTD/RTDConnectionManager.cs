/*
 * Accepts TCP clients on a background task and keeps one ExcelConnection per accepted socket, all
 * sharing this manager's dataProviders dictionary. Providers added here are seen by every
 * connection through that shared instance. RemoveDataProvider also tells each live connection to
 * drop its table subscription. Each connection's Disconnected event comes back to
 * OnConnectionDisconnected, which removes and disposes it. The connections list has its own lock,
 * and callers take a snapshot of it before calling into connections, so no connection code runs
 * while the lock is held.
 */
using System;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.RTD;

/// <summary>
/// Manager of RTD server connections
/// </summary>
public sealed class RTDConnectionManager : IDisposable
{
	private readonly System.Collections.Generic.List<Server.ExcelConnection> connections = new System.Collections.Generic.List<Server.ExcelConnection>();

	private CancellationTokenSource cancellationTokenSource;

	private Socket listenerSocket;

	private readonly System.Collections.Concurrent.ConcurrentDictionary<string, IRTDTableDataProvider> dataProviders = new System.Collections.Concurrent.ConcurrentDictionary<string, IRTDTableDataProvider>();

	public void StartConnection()
	{
		cancellationTokenSource = new CancellationTokenSource();
		CancellationToken cancellationToken = cancellationTokenSource.Token;
		Task.Factory.StartNew(delegate
		{
			try
			{
				// Binds to the last address in the host's DNS entry on port 22000 with a backlog
				// of 10. A failure here is logged by the outer catch and ends the task.
				IPAddress address = Dns.GetHostEntry(Dns.GetHostName()).AddressList.Last();
				IPEndPoint localEP = new IPEndPoint(address, 22000);
				listenerSocket = new Socket(address.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
				listenerSocket.Bind(localEP);
				listenerSocket.Listen(10);
				while (!cancellationToken.IsCancellationRequested)
				{
					try
					{
						// Accept blocks until a client arrives. A failed accept is logged and the
						// loop tries again.
						Socket socket = listenerSocket.Accept();
						AlvoTo.Modules.ServerStream.Sockets.SyncSocketStream<AlvoTo.Modules.ServerStream.PacketSeparators.ProtobufPacketSeparator> stream = new AlvoTo.Modules.ServerStream.Sockets.SyncSocketStream<AlvoTo.Modules.ServerStream.PacketSeparators.ProtobufPacketSeparator>(null)
						{
							Socket = socket
						};
						Server.ExcelConnection connection = new Server.ExcelConnection(stream, dataProviders);
						connection.Disconnected += OnConnectionDisconnected;
						lock (connections)
						{
							connections.Add(connection);
						}
					}
					catch (Exception exception)
					{
						Core.Instance.Loggers.Log(exception);
					}
				}
			}
			catch (Exception exception2)
			{
				Core.Instance.Loggers.Log(exception2);
			}
		}, cancellationToken);
	}

	public bool ContainsDataProvider(string id)
	{
		return dataProviders.ContainsKey(id);
	}

	public void AddDataProvider(string id, IRTDTableDataProvider provider)
	{
		// TryAdd keeps the first provider when an id is already registered.
		dataProviders.TryAdd(id, provider);
	}

	public void RemoveDataProvider(string id)
	{
		dataProviders.TryRemove(id, out var _);
		Server.ExcelConnection[] snapshot;
		lock (connections)
		{
			snapshot = connections.ToArray();
		}
		foreach (Server.ExcelConnection item in snapshot)
		{
			item.RemoveDataProvider(id);
		}
	}

	private void OnConnectionDisconnected(Server.ExcelConnection connection)
	{
		lock (connections)
		{
			connections.Remove(connection);
		}
		connection.Disconnected -= OnConnectionDisconnected;
		connection.Dispose();
	}

	public void Dispose()
	{
		if (cancellationTokenSource != null)
		{
			// The token is cancelled before the socket is closed. When the blocked Accept fails on
			// close, the loop's next check sees the cancellation and exits.
			cancellationTokenSource.Cancel();
			cancellationTokenSource.Dispose();
			cancellationTokenSource = null;
		}
		if (listenerSocket != null)
		{
			try
			{
				if (listenerSocket.Connected)
				{
					listenerSocket.Disconnect(reuseSocket: true);
				}
				listenerSocket.Close();
				listenerSocket.Dispose();
			}
			catch (Exception exception)
			{
				Core.Instance.Loggers.Log(exception);
			}
		}
		Server.ExcelConnection[] snapshot;
		lock (connections)
		{
			snapshot = connections.ToArray();
			connections.Clear();
		}
		foreach (Server.ExcelConnection item in snapshot)
		{
			// Detaching first keeps OnConnectionDisconnected from also running for a connection
			// that is being disposed here.
			item.Disconnected -= OnConnectionDisconnected;
			item.Dispose();
		}
	}
}

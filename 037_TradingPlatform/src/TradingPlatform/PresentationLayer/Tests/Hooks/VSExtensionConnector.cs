/*
 * Runs a local TCP listener that VS extensions connect to, and turns the messages they send into
 * debug start and stop actions on strategies and indicators in the active workspace. Setting
 * Enable to true starts a background accept loop and setting it to false tears it down; changing
 * PortNumber while enabled restarts the listener on the new port. Each accepted local connection
 * becomes a socket stream whose packets reach SocketStream_DataReceived. The socket, the
 * cancellation source and the stream list are shared between the setters, the accept loop and
 * StopConnection, and Init must run first because it creates the stream list.
 */
namespace TradingPlatform.PresentationLayer.Tests.Hooks
{
	using System;
	using System.Collections.Generic;
	using System.Linq;
	using System.Net;
	using System.Net.Sockets;
	using System.Threading;
	using System.Threading.Tasks;

	using ConsoleStartup;

	using AlvoTo.Modules.ServerStream;
	using AlvoTo.Modules.ServerStream.MessagePackSerializers;
	using AlvoTo.Modules.ServerStream.PacketSeparators;
	using AlvoTo.Modules.ServerStream.Sockets;

	using TradingPlatform.BusinessLayer;
	using TradingPlatform.BusinessLayer.Integration;
	using TradingPlatform.PresentationLayer.CommonExtensions;
	using TradingPlatform.PresentationLayer.Plugins;
	using TradingPlatform.PresentationLayer.Tests.Constants;

	using VisualStudioExtension.TransportProtocol;

	using ServerStream = AlvoTo.Modules.ServerStream.ServerStream;
	// the host's Application (its active workspace), not the plugins' one the Plugins using would give
	using Application = TradingPlatform.PresentationLayer.Application;

	/// <summary>
	/// Allows to connect to the VS Extensions VSTools.
	/// </summary>
	internal sealed class VSExtensionConnector : IDisposable
	{
		private const string BacktestPanelName = "BacktestOptimizePanel";
		private bool enable;
		private int portNumber;

		private Socket socket;
		private CancellationTokenSource cancellationTokenSource;
		private List<IStream> connectedVsExtensions;

		public bool Enable
		{
			get => this.enable;
			set
			{
				this.enable = value;

				if (this.enable)
				{
					this.Connection();
				}
				else
				{
					this.StopConnection();
				}
			}
		}

		/// <summary>
		/// While disabled, the new port is only stored and is read the next time Connection binds.
		/// </summary>
		public int PortNumber
		{
			get => this.portNumber;
			set
			{
				this.portNumber = value;
				if (this.enable)
				{
					this.StopConnection();
					this.Connection();
				}
			}
		}

		/// <summary>
		/// Must run before Enable or Dispose, because StopConnection iterates the list created
		/// here.
		/// </summary>
		public void Init()
		{
			this.portNumber = 21000;
			this.connectedVsExtensions = [];
		}

		public void Dispose() => this.StopConnection();

		/// <summary>
		/// The token is copied into a local, so this loop keeps watching its own source even after
		/// a later call replaces the field.
		/// </summary>
		private void Connection()
		{
			this.cancellationTokenSource = new CancellationTokenSource();
			var cancellationToken = cancellationTokenSource.Token;

			_ = Task.Factory.StartNew(Static, cancellationToken);
			return;

			void Static()
			{
				// A stop issued before the task starts skips binding entirely.
				if (cancellationToken.IsCancellationRequested)
				{
					return;
				}

				try
				{
					// The same host entry later serves as the allow-list for incoming peers.
					var localMachine = Dns.GetHostEntry(Dns.GetHostName());
					var ipAddress = localMachine.AddressList.Last();

					var localEndPoint = new IPEndPoint(ipAddress, this.PortNumber);

					this.socket = new Socket(ipAddress.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
					this.socket.Bind(localEndPoint);
					this.socket.Listen(10);

					while (true)
					{
						// Cancellation is checked only between accepts; closing the socket makes a
						// blocked Accept throw, the inner catch logs it, and this check then ends
						// the loop.
						if (cancellationToken.IsCancellationRequested)
						{
							return;
						}

						try
						{
							var handler = this.socket.Accept();
							// Connections from non-local peers are closed at once and the loop
							// keeps listening.
							if (handler.RemoteEndPoint is not IPEndPoint remoteEndPoint || !IsLocalAddress(remoteEndPoint.Address, localMachine.AddressList))
							{
								handler.Close();
								continue;
							}

							// The protobuf packet separator splits the byte stream into messages,
							// each raised through DataReceived.
							var socketStream = new SyncSocketStream<ProtobufPacketSeparator>(null) { Socket = handler };
							socketStream.DataReceived += this.SocketStream_DataReceived;
							this.connectedVsExtensions.Add(socketStream);
						}
						catch (Exception exception)
						{
							Core.Instance.Loggers.Log(exception);
						}
					}
				}
				catch (Exception exception)
				{
					Core.Instance.Loggers.Log(exception);
				}
			}
		}

		private void StopConnection()
		{
			// Cancel comes before closing the socket, so the failing Accept is followed by a loop
			// exit rather than another accept.
			this.cancellationTokenSource?.Cancel();

			if (this.socket != null)
			{
				try
				{
					if (this.socket.Connected)
					{
						this.socket.Disconnect(true);
					}

					this.socket.Close();
					this.socket.Dispose();
					this.socket = null;
				}
				catch (Exception exception)
				{
					Core.Instance.Loggers.Log(exception);
				}
			}

			// Unsubscribing stops any late packets from a disconnected stream from reaching the
			// handler.
			foreach (var connectedVsExtension in this.connectedVsExtensions)
			{
				connectedVsExtension.Disconnect(null);
				connectedVsExtension.DataReceived -= this.SocketStream_DataReceived;
			}

			this.connectedVsExtensions.Clear();
		}

		private void SocketStream_DataReceived(object sender, StreamEventArgs dataReadEventArgs)
		{
			try
			{
				// The first four bytes of each packet are dropped before the remainder is decoded
				// as a protobuf message.
				var msg = VSCustomMessageBase.FromProtoBufBytes(dataReadEventArgs.Data.Skip(4).ToArray());
				switch (msg)
				{
					case MessageVSStartDebugStrategy msgStartStrategy:
					{
						var strategy = GetStrategy(msgStartStrategy.StrategyKey);
						// With no matching open strategy panel, the user is asked to confirm, and
						// only on Yes is a run-strategy plugin opened with the key and the console
						// options.
						if (strategy == null)
						{
							Application.Instance.Notifications.ShowConfirmation(
								MessageNotification.Debug(),
								(e) =>
								{
									if (e != MessageBoxResult.Yes)
									{
										return;
									}

									var options = new ConsoleStartupOptions
									{
										SocketAddress = msgStartStrategy.ConsoleIpAddress ?? LocalEnvironment.VSConsoleListenerAddress,
										SocketPort = msgStartStrategy.ConsolePort,
									};

									Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
									{
										Name = ApplicationStrategyHandler.RunStrategyCommand,
										Parameters = new PluginParameters(ApplicationStrategyHandler.KeyAppParameterKey, msgStartStrategy.StrategyKey).Add(ConsoleStartupArgs.OptionsArg, options),
									});
								});
						}
						else
						{
							// An open panel just receives the console options, with the local
							// listener address used when the message has none.
							strategy.SetSharedPropertyValue(ConsoleStartupArgs.OptionsArg, new ConsoleStartupOptions
							{
								SocketAddress = msgStartStrategy.ConsoleIpAddress ?? LocalEnvironment.VSConsoleListenerAddress,
								SocketPort = msgStartStrategy.ConsolePort,
							});
						}
						break;
					}

					case MessageVSStartDebugIndicator msgStartIndicator:
					{
						Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
						{
							Name = ApplicationIndicatorHandler.LoadIndicatorCommand,
							Parameters = new PluginParameters(ApplicationIndicatorHandler.IndicatorLoadKeyParameterKey, msgStartIndicator.IndicatorKey),
						});
						break;
					}

					case MessageVSStopDebug msgStop:
					{
						var strategy = GetStrategy(msgStop.ScriptKey);
						if (strategy == null)
						{
							// An unknown script key ends handling without logging.
							return;
						}

						strategy.SetSharedPropertyValue(ConsoleStartupArgs.OptionsArg, null);
						break;
					}
				}
			}
			catch (Exception exception)
			{
				// Decoding or handling errors are logged, so one bad packet does not end the
				// stream's event delivery.
				Core.Instance.Loggers.Log(exception);
			}
		}

		private static bool IsLocalAddress(IPAddress address, IPAddress[] localAddresses)
		{
			if (address.IsIPv4MappedToIPv6)
			{
				address = address.MapToIPv4();
			}

			return IPAddress.IsLoopback(address)
				|| localAddresses.Any(local => (local.IsIPv4MappedToIPv6 ? local.MapToIPv4() : local).Equals(address));
		}

		/// <summary>
		/// Returns the first strategy panel in the active workspace whose StrategyInfo key text
		/// contains strategyKey (for example "abc" matches "xabcy"), or null when none does.
		/// </summary>
		private static IPlugin GetStrategy(string strategyKey)
		{
			return Application.Instance.ActiveWorkspace.Plugins
				.Where(static e => e.Name == BacktestNames.PanelStrategyKey)
				.FirstOrDefault(e =>
				{
					if (e.GetSharedPropertyValue(BacktestNames.ProgramElementKey) is not StrategyInfo info)
					{
						return false;
					}

					return info.Key.ToString().Contains(strategyKey);
				});
		}
	}
}

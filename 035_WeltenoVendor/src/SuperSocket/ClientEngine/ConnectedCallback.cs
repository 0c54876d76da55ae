using System;
using System.Net.Sockets;

namespace SuperSocket.ClientEngine;

/// <summary>
/// The socket which has be connected
/// </summary>
/// <param name="socket">The socket.</param>
/// <param name="state">The state.</param>
/// <param name="e"><see cref="SocketAsyncEventArgs"/> instance containing the event data.</param>
/// <param name="exception">The exception.</param>
public delegate void ConnectedCallback(Socket socket, object state, SocketAsyncEventArgs e, Exception exception);

using System;
using System.Net;

namespace SuperSocket.ClientEngine;

/// <summary>
/// The interface of proxy connector
/// </summary>
public interface IProxyConnector
{
	/// <summary>
	/// Connects the proxy server.
	/// </summary>
	/// <param name="remoteEndPoint">The remote endpoint.</param>
	void Connect(EndPoint remoteEndPoint);

	/// <summary>
	/// Occurs when background proxy process completed.
	/// </summary>
	event EventHandler<ProxyEventArgs> Completed;
}

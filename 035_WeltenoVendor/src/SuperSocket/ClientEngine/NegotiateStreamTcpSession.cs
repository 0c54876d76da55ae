/*
 * Authenticates a newly connected socket as a Negotiate client, using m_SecureCredential cast to
 * NetworkCredential and HostName as the target. On success the stream goes to
 * OnAuthenticatedStreamConnected; on failure, including a failed cast, the socket is closed and
 * OnError is raised.
 */
using System;
using System.Security.Authentication;
using System.Net.Security;
using System.Net.Sockets;
using System.Net;
using System.Security.Cryptography.X509Certificates;

namespace SuperSocket.ClientEngine
{
    /// <summary>
    /// A session using the Negotiate protocol to authenticate the communication with server
    /// </summary>
    public class NegotiateStreamTcpSession : AuthenticatedStreamTcpSession
    {
        protected override async void OnGetSocket(SocketAsyncEventArgs e)
        {
            // The NetworkStream owns Client and the NegotiateStream does not leave it open, so
            // disposing the outer stream closes the socket.
            var Stream = new NegotiateStream(new NetworkStream(Client, true), false);

            try
            {
                await Stream.AuthenticateAsClientAsync((NetworkCredential)m_SecureCredential, HostName);
            }
            catch (Exception exc)
            {
                EnsureSocketClosed();
                OnError(exc);
                return;
            }

            OnAuthenticatedStreamConnected(Stream);
        }
    }
}

/*
 * Receives and sends data for a TCP session over the authenticated stream in m_Stream.
 * ReceiveAsync reads into the Buffer segment and passes each chunk to OnDataReceived until the
 * connection ends. SendAsync writes queued segments in order, flushes, then calls
 * OnSendingCompleted. On a stream error both methods report it via OnError unless
 * IsIgnorableException matches, and they raise OnClosed only when EnsureSocketClosed returns true.
 */
using System;
using System.Security.Cryptography.X509Certificates;
using System.Net.Security;
using System.Threading;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Threading.Tasks;

namespace SuperSocket.ClientEngine
{
    public abstract partial class AuthenticatedStreamTcpSession : TcpClientSession
    {
        protected override async Task ReceiveAsync()
        {
            while (IsConnected)
            {
                if (Client == null || m_Stream == null)
                    break;

                var buffer = Buffer;

                int thisRead;

                try
                {
                    thisRead = await m_Stream.ReadAsync(buffer.Array, buffer.Offset, buffer.Count, CancellationToken.None);
                }
                catch (Exception e)
                {
                    if (!IsIgnorableException(e))
                        OnError(e);

                    if (EnsureSocketClosed(Client))
                        OnClosed();

                    break;
                }

                // Zero bytes read means the peer closed the stream, so the session closes instead
                // of reading again.
                if (thisRead == 0)
                {
                    if (EnsureSocketClosed(Client))
                        OnClosed();

                    break;
                }

                OnDataReceived(buffer.Array, buffer.Offset, thisRead);
            }
        }

        /// <summary>
        /// Sends the stream async.
        /// </summary>
        /// <param name="items">The items.</param>
        protected override async Task SendAsync(PosList<ArraySegment<byte>> items)
        {
            try
            {
                // Starts from items.Position, so earlier segments are skipped; awaiting each write
                // keeps the segments in list order.
                for (var i = items.Position; i < items.Count; i++)
                {
                    var segment = items[i];
                    await m_Stream.WriteAsync(segment.Array, segment.Offset, segment.Count, CancellationToken.None);
                }

                m_Stream.Flush();
            }
            catch (Exception e)
            {
                if (!IsIgnorableException(e))
                    OnError(e);

                if (EnsureSocketClosed(Client))
                    OnClosed();

                return;
            }

            // Reached only when every write and the flush succeeded.
            OnSendingCompleted();
        }
    }
}

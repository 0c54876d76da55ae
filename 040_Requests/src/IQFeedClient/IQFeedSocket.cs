/*
 * Wraps one TCP connection to a host and port chosen by channel, sends text commands and turns the
 * incoming stream into comma-split lines. Connect opens the socket and starts ReadLoop on a
 * background task tied to a fresh cancellation token, and Disconnect cancels that token and closes
 * the socket. ReadLoop buffers received bytes until a newline arrives, then raises MessageReceived
 * once per non-empty line with its fields. Connect, Disconnect and Send log errors through
 * Core.Instance.Loggers instead of throwing them to the caller.
 */
namespace IQFeedClient
{
    using System;
    using System.Linq;
    using System.Net;
    using System.Net.Sockets;
    using System.Text;
    using System.Threading;
    using System.Threading.Tasks;
    using TradingPlatform.BusinessLayer;

    internal class IQFeedSocket
    {
        /// <summary>
        /// Raised on the read task with the comma-separated fields of one line, after trailing
        /// carriage returns and newlines are trimmed; a handler exception is logged and the next
        /// line is still delivered.
        /// </summary>
        public event Action<string[]> MessageReceived;

        private readonly EndPoint endPoint;
        /// <summary>
        /// Replaced on every Connect and set to null by a successful Disconnect; ReadLoop keeps its
        /// own reference, so it isn't affected when this field changes.
        /// </summary>
        private Socket socket;
        /// <summary>
        /// One is created per Connect; its token is shared by the read task, and cancelling it
        /// stops that loop at its next check.
        /// </summary>
        private CancellationTokenSource cancellationTokenSource;

        /// <summary>
        /// Reports the socket's last-known state, which the Socket class updates only after an I/O
        /// operation, so it can stay true for a while after the peer has gone.
        /// </summary>
        public bool Connected
        {
            get
            {
                if (socket == null)
                {
                    return false;
                }
                return socket.Connected;
            }
        }

        public IQFeedSocket(SocketChannel TCPSocketType)
        {
            // IPAddress.Parse needs a numeric address literal, so a host name here throws from the
            // constructor; the fallback applies only when IQFeedEndpoints.Host is null.
            var ipAddress = IPAddress.Parse(IQFeedEndpoints.Host ?? a.g.낒냶());
            // The channel gives the default port, which is then passed through
            // IQFeedEndpoints.Resolve before use.
            int port = IQFeedEndpoints.Resolve(GetPort(TCPSocketType));
            var endPoint = new IPEndPoint(ipAddress, port);
            this.endPoint = endPoint;
        }

        public bool Connect()
        {
            try
            {
                // Calling Connect again tears down the previous socket and its read task first, so
                // one loop runs per instance.
                if (socket != null)
                {
                    Disconnect();
                }
                socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
                // Blocking connect; a refused or unreachable endpoint throws and lands in the
                // catch, giving false.
                socket.Connect(endPoint);
                cancellationTokenSource = new CancellationTokenSource();
                var token = cancellationTokenSource.Token;
                // The loop runs on a task so Connect returns right after the connection succeeds;
                // the same token goes to StartNew, so a cancellation before the task starts keeps
                // it from running.
                Task.Factory.StartNew(delegate
                {
                    ReadLoop(token);
                }, token);
                return true;
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
                return false;
            }
        }

        public void Disconnect()
        {
            try
            {
                // Cancelling first lets ReadLoop leave at its next cancellation check instead of
                // carrying on with a closing socket.
                cancellationTokenSource?.Cancel();
                if (socket.Connected)
                {
                    // Shutdown is only valid on a connected socket, so it's skipped when the link
                    // is already down; Close runs either way.
                    socket.Shutdown(SocketShutdown.Both);
                }
                socket.Close();
                socket = null;
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        public void Send(string message)
        {
            try
            {
                // The suffix is added to every command, so callers pass the bare command text.
                message += a.g.낒냎();
                if (socket == null)
                {
                    throw new InvalidOperationException();
                }
                // ASCII encoding turns any character outside 0 to 127 into '?', so commands must
                // be plain ASCII.
                byte[] data = Encoding.ASCII.GetBytes(message);
                // A short send counts as failure; this and the missing-socket case throw only to
                // reach the catch, so the caller gets nothing back beyond the log entry.
                if (socket.Send(data, data.Length, SocketFlags.None) != data.Length)
                {
                    throw new InvalidOperationException();
                }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        private void ReadLoop(CancellationToken cancellationToken)
        {
            // Captured once so Disconnect nulling or Connect replacing the field doesn't swap the
            // socket under a running loop.
            var socket = this.socket;
            // Holds text received after the last newline, carried into the next read so a line
            // split across reads is joined.
            StringBuilder incomingMessageText = new StringBuilder();
            // 256 KiB read buffer; each Receive takes at most this many bytes and the rest stays
            // queued for the next pass.
            byte[] incomingMessageBuffer = new byte[262144];
            while (true)
            {
                try
                {
                    if (cancellationToken.IsCancellationRequested)
                    {
                        break;
                    }
                    // Waits up to 500,000 microseconds (0.5 s) for data, so cancellation is
                    // noticed at least twice a second even on a quiet connection.
                    if (!socket.Poll(500000, SelectMode.SelectRead))
                    {
                        continue;
                    }
                    if (cancellationToken.IsCancellationRequested)
                    {
                        break;
                    }
                    // A readable socket with nothing available means the peer closed the
                    // connection, so the loop ends.
                    if (socket.Available == 0)
                    {
                        break;
                    }
                    // With Available above zero this Receive returns without waiting for more
                    // data.
                    int receivedBytesCount = socket.Receive(incomingMessageBuffer, 0, incomingMessageBuffer.Length, SocketFlags.None);
                    if (cancellationToken.IsCancellationRequested)
                    {
                        break;
                    }
                    incomingMessageText.Append(Encoding.ASCII.GetString(incomingMessageBuffer, 0, receivedBytesCount));
                    // Only text up to the last newline is processed. Example: the buffer holds
                    // "A,1\r\nB,2\r\nC," so lines "A,1" and "B,2" are raised and "C," waits for
                    // more bytes.
                    int lastNewLineIndex = incomingMessageText.ToString().LastIndexOf('\n');
                    if (lastNewLineIndex == -1)
                    {
                        continue;
                    }

                    // Splitting the complete part on '\n' leaves one empty entry after the final
                    // newline; the IsNullOrEmpty check below drops it along with blank lines.
                    var message = incomingMessageText.ToString(0, lastNewLineIndex + 1).Split('\n').Select((string x) => x.TrimEnd('\r', '\n'));
                    // Keeps the partial tail when text follows the last newline, otherwise empties
                    // the builder.
                    if (lastNewLineIndex < incomingMessageText.Length - 1)
                    {
                        incomingMessageText.Remove(0, lastNewLineIndex + 1);
                    }
                    else
                    {
                        incomingMessageText.Length = 0;
                    }
                    foreach (string m in message)
                    {
                        if (cancellationToken.IsCancellationRequested)
                        {
                            // Returns rather than breaking, so lines already parsed but not yet
                            // raised are dropped once cancellation is requested.
                            return;
                        }
                        if (string.IsNullOrEmpty(m))
                        {
                            continue;
                        }
                        try
                        {
                            // Each line is split on every comma with no quote handling, so
                            // "Q,ABC,1.5" yields three fields.
                            MessageReceived.Invoke(m.Split(','));
                        }
                        catch (Exception e)
                        {
                            Core.Instance.Loggers.Log(e);
                        }
                    }
                }
                catch (Exception e)
                {
                    // Errors from Poll, Receive or decoding are logged and the loop tries again on
                    // its next pass.
                    Core.Instance.Loggers.Log(e);
                }
            }
        }

        private int GetPort(SocketChannel TCPSocketType)
        {
            int port;
            // Several channels share port 9100, but each IQFeedSocket opens its own connection, so
            // they are separate connections to one port.
            switch (TCPSocketType)
            {
                case SocketChannel.Level1:
                    port = 5009;
                    break;

                case SocketChannel.낔냍:
                case SocketChannel.Lookup:
                case SocketChannel.Chains:
                case SocketChannel.SecondaryLookup:
                    port = 9100;
                    break;

                case SocketChannel.Level2:
                    port = 9200;
                    break;

                case SocketChannel.Admin:
                    port = 9300;
                    break;

                case SocketChannel.낔냨:
                    port = 9400;
                    break;

                default:
                    // An unlisted channel throws from the constructor, since GetPort runs there.
                    throw new Exception(a.g.낒낰());
            }
            return port;
        }
    }
}

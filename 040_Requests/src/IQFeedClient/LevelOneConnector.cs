/*
 * Holds one fixed socket object per data channel plus a 냯낸 process object, merges the updates of
 * all of them into a single UpdateReceived event, and routes each outgoing IQFeedRequest to a
 * socket by its SocketType. Connect must run before Send: it sets up the process object, waits for
 * the admin socket, then calls 낿 on each other socket in a fixed order and throws on the first
 * false. Requests on the Lookup channel get a socket of their own, stored by RequestId and
 * released when an update of type 냯넉 or 냯낥 arrives for it. Disconnect releases those per-request
 * sockets first, then the fixed ones.
 */
namespace IQFeedClient
{
    using System;
    using System.Collections.Concurrent;
    using System.Threading;
    using TradingPlatform.BusinessLayer;

    internal class LevelOneConnector
    {
        /// <summary>
        /// Carries updates from every socket, per-request ones included, and is raised
        /// synchronously on whatever thread the source socket raises its own event.
        /// </summary>
        public event Action<냯넑> UpdateReceived;

        /// <summary>
        /// Recreated on each Connect and null until the first one, which keeps Connected false.
        /// </summary>
        private 냯낸 iqConnectProcess;
        private readonly 냯냗 adminSocket;
        private readonly 냯냿 levelOneSocket;
        private readonly 냯낫 levelTwoSocket;
        private readonly 냯넊 chainsSocket;
        private readonly 냯넊 lookupSocket;
        /// <summary>
        /// Maps a Lookup request's RequestId to the socket opened for it; the concurrent dictionary
        /// lets Send add entries while OnLookupUpdate and Disconnect remove them without a separate
        /// lock.
        /// </summary>
        private readonly ConcurrentDictionary<long, 냯넊> requestSockets;
        private readonly 냯넊 secondaryLookupSocket;

        public bool Connected
        {
            get
            {
                // Only the process state and the chains, lookup, level-one and level-two sockets
                // are checked; the admin, secondary-lookup and per-request sockets don't affect
                // the result.
                if (iqConnectProcess == null || !iqConnectProcess.ProcessIQFeedIsActive)
                {
                    return false;
                }
                if (!chainsSocket.Connected)
                {
                    return false;
                }
                if (!lookupSocket.Connected)
                {
                    return false;
                }
                if (!levelOneSocket.Connected)
                {
                    return false;
                }
                if (!levelTwoSocket.Connected)
                {
                    return false;
                }
                return true;
            }
        }

        public LevelOneConnector()
        {
            adminSocket = new 냯냗();
            adminSocket.UpdateReceived += OnUpdate;
            chainsSocket = new 냯넊(SocketChannel.Chains);
            chainsSocket.UpdateReceived += OnUpdate;
            levelOneSocket = new 냯냿();
            levelOneSocket.UpdateReceived += OnUpdate;
            levelTwoSocket = new 냯낫();
            levelTwoSocket.UpdateReceived += OnUpdate;
            lookupSocket = new 냯넊(SocketChannel.낔냍);
            lookupSocket.UpdateReceived += OnUpdate;
            requestSockets = new ConcurrentDictionary<long, 냯넊>();
            secondaryLookupSocket = new 냯넊(SocketChannel.SecondaryLookup);
            secondaryLookupSocket.UpdateReceived += OnUpdate;
        }

        public void Connect(string address, string port, CancellationToken cancellationToken)
        {
            // Removing before adding keeps exactly one subscription per socket whether or not
            // Disconnect ran after the constructor's subscription; without it a repeated Connect
            // would deliver each update twice.
            adminSocket.UpdateReceived -= OnUpdate;
            adminSocket.UpdateReceived += OnUpdate;
            chainsSocket.UpdateReceived -= OnUpdate;
            chainsSocket.UpdateReceived += OnUpdate;
            levelOneSocket.UpdateReceived -= OnUpdate;
            levelOneSocket.UpdateReceived += OnUpdate;
            levelTwoSocket.UpdateReceived -= OnUpdate;
            levelTwoSocket.UpdateReceived += OnUpdate;
            lookupSocket.UpdateReceived -= OnUpdate;
            lookupSocket.UpdateReceived += OnUpdate;
            secondaryLookupSocket.UpdateReceived -= OnUpdate;
            secondaryLookupSocket.UpdateReceived += OnUpdate;
            iqConnectProcess = new 냯낸();
            iqConnectProcess.낿();
            // Checked between the two 낿 calls on the process object, so a cancelled connect stops
            // before the call that takes the token.
            cancellationToken.ThrowIfCancellationRequested();
            if (!iqConnectProcess.낿(address, port, cancellationToken))
            {
                throw new Exception(a.g.냑());
            }
            adminSocket.낿();
            // Waits at most 100 × 50 ms, about 5 seconds, for the admin socket, failing early if
            // ProcessIQFeedIsActive turns false or the token is cancelled; when the wait runs out
            // the method carries on to the other sockets.
            for (int i = 0; i < 100; i++)
            {
                if (adminSocket.Connected)
                {
                    break;
                }
                if (!iqConnectProcess.ProcessIQFeedIsActive)
                {
                    throw new Exception(a.g.넍());
                }
                cancellationToken.ThrowIfCancellationRequested();
                Thread.Sleep(50);
            }
            // Each socket's 낿 must return true; the first false throws, and sockets handled before
            // it are not undone here, so Disconnect is what resets them.
            if (!chainsSocket.낿())
            {
                throw new Exception(a.g.냅());
            }
            if (!levelOneSocket.낿())
            {
                throw new Exception(a.g.낞());
            }
            if (!levelTwoSocket.낿())
            {
                throw new Exception(a.g.낮());
            }
            if (!lookupSocket.낿())
            {
                throw new Exception(a.g.낒낿());
            }
            if (!secondaryLookupSocket.낿())
            {
                throw new Exception(a.g.낒낒());
            }
        }

        public void Disconnect()
        {
            // All steps share one try block, so an exception from any step is logged and the steps
            // after it are skipped.
            try
            {
                // Per-request sockets go first, with the handler removed before 낒, so later
                // updates from them no longer reach UpdateReceived.
                foreach (냯넊 socketBufferTask in requestSockets.Values)
                {
                    socketBufferTask.UpdateReceived -= OnLookupUpdate;
                    socketBufferTask.낒();
                }
                requestSockets.Clear();
                lookupSocket.낒();
                lookupSocket.UpdateReceived -= OnUpdate;
                levelOneSocket.낒();
                ((냯났)levelOneSocket).UpdateReceived -= OnUpdate;
                levelTwoSocket.낒();
                levelTwoSocket.UpdateReceived -= OnUpdate;
                chainsSocket.낒();
                chainsSocket.UpdateReceived -= OnUpdate;
                adminSocket.낒();
                adminSocket.UpdateReceived -= OnUpdate;
                secondaryLookupSocket.낒();
                secondaryLookupSocket.UpdateReceived -= OnUpdate;
                // The process object is null only if Connect never ran.
                iqConnectProcess?.낿();
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        public void Send(IQFeedRequest Request)
        {
            // Routing uses SocketType alone, so each request class decides its destination; chain
            // requests go to the shared chainsSocket even though they carry a RequestId.
            switch (Request.SocketType)
            {
                case SocketChannel.Level1:
                    levelOneSocket.낿(Request);
                    break;

                case SocketChannel.Level2:
                    levelTwoSocket.낿(Request);
                    break;

                // The 낔냍 channel shares the single lookupSocket, while Lookup below opens one
                // socket per request.
                case SocketChannel.낔냍:
                    lookupSocket.낿(Request);
                    break;

                case SocketChannel.Lookup:
                {
                    if (!(Request is LookupRequest lookupRequest))
                    {
                        throw new Exception(a.g.낒낭());
                    }
                    // Only a request whose RequestId has no socket yet is sent. Example: ids 5 and
                    // 6 each get a socket, but another request with id 5 arriving before 5 is
                    // released is neither queued nor sent.
                    if (!requestSockets.TryGetValue(lookupRequest.RequestId, out var socketBufferTask))
                    {
                        socketBufferTask = new 냯넊(SocketChannel.Lookup);
                        // Stored before subscribing and sending, so an update that arrives for
                        // this id can already find and release the entry.
                        requestSockets[lookupRequest.RequestId] = socketBufferTask;
                        socketBufferTask.UpdateReceived += OnLookupUpdate;
                        socketBufferTask.낿();
                        socketBufferTask.낿(Request);
                    }
                    break;
                }
                case SocketChannel.Chains:
                    chainsSocket.낿(Request);
                    break;

                case SocketChannel.Admin:
                    adminSocket.낿(Request);
                    break;

                case SocketChannel.SecondaryLookup:
                    secondaryLookupSocket.낿(Request);
                    break;

                default:
                    // An unlisted channel throws to the caller, since Send has no catch of its
                    // own.
                    throw new Exception(a.g.낒넌());
            }
        }

        private void OnUpdate(냯넑 Update)
        {
            // Forwarded unchanged; with no subscriber the update is dropped.
            UpdateReceived?.Invoke(Update);
        }

        private void OnLookupUpdate(냯넑 Update)
        {
            // Either message type ends the request: its socket is released before the update is
            // forwarded, so a handler that sends a new request with the same RequestId gets a
            // fresh socket.
            if (Update is 냯넉 updateMessage)
            {
                ReleaseRequestSocket(updateMessage.RequestId);
            }
            else if (Update is 냯낥 endMessage)
            {
                ReleaseRequestSocket(endMessage.RequestId);
            }
            UpdateReceived?.Invoke(Update);
        }

        private void ReleaseRequestSocket(long requestId)
        {
            // TryRemove makes the release happen once even if both a 냯넉 and a 냯낥 arrive, or after
            // Disconnect has already cleared the map.
            if (requestSockets.TryRemove(requestId, out var socketBufferTask))
            {
                socketBufferTask.UpdateReceived -= OnLookupUpdate;
                socketBufferTask.낒();
            }
        }
    }
}

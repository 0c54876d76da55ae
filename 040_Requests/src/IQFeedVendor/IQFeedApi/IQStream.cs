/*
 * Base stream for one port: it owns a socket, routes every line the socket delivers to the derived
 * ProcessMessage, and passes parsed messages to subscribers through RaiseMessage. Connect sends a
 * protocol line taken from the config as soon as the socket opens; IQAdminStream calls it before
 * sending its own commands.
 */
namespace IQFeedVendor.IQFeedApi
{
    internal abstract class IQStream
    {
        private System.Action<IQMessage> messageReceived;
        protected IQSocket socket;

        /// <summary>data callback</summary>
        public event System.Action<IQMessage> MessageReceived
        {
            add
            {
                System.Action<IQMessage> oldVal, tmpVal;
                // Lock-free subscribe: the combined delegate is stored only if no other thread
                // changed the field in between, otherwise the loop retries with the fresh value.
                do
                {
                    oldVal = messageReceived;
                    var newVal = (System.Action<IQMessage>)System.Delegate.Combine(oldVal, value);
                    tmpVal = System.Threading.Interlocked.CompareExchange(ref messageReceived, newVal, oldVal);
                }
                while (tmpVal != oldVal);
            }
            remove
            {
                System.Action<IQMessage> oldVal, tmpVal;
                // Same retry pattern for unsubscribing.
                do
                {
                    oldVal = messageReceived;
                    var newVal = (System.Action<IQMessage>)System.Delegate.Remove(oldVal, value);
                    tmpVal = System.Threading.Interlocked.CompareExchange(ref messageReceived, newVal, oldVal);
                }
                while (tmpVal != oldVal);
            }
        }

        protected IQ_Config config = new IQ_Config();

        public IQStream(IQPort port)
        {
            socket = new IQSocket(port);
            socket.MessageReceived += ProcessMessage;
        }

        /// <summary>connect and init the connection</summary>
        public virtual bool Connect()
        {
            var c = socket.Connect();
            if (c)
            {
                socket.Send($"{a.g.낒너()}{config.Protocol}");
            }
            return c;
        }

        /// <summary>disconnect</summary>
        public virtual void Disconnect()
        {
            // A second call, or a call before Connect, returns here without touching the socket.
            if (socket.Connected == false)
            {
                return;
            }
            socket.Disconnect();
        }

        public abstract void ProcessMessage(string[] fields);

        public virtual bool Connected
        {
            get
            {
                return socket.Connected;
            }
        }

        internal virtual void Send(IQRequest request)
        {
            socket.Send(request.RawData);
        }

        protected void RaiseMessage(IQMessage message)
        {
            // Subscribers run synchronously on the thread that delivered the line; with none, the
            // message is dropped.
            if (messageReceived != null)
            {
                messageReceived?.Invoke(message);
            }
        }
    }
}

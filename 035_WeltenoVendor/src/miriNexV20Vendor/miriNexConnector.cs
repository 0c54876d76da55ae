using miriNex.ProtoFiles;
using System;
using System.IO;
using System.Linq;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace miriNexV20Vendor
{
    /// <summary>
    /// This class is responsible for connecting to miriNex and sending commends (sending - write; receiving - read).
    /// </summary>
    sealed class miriNexConnector
    {
        /// <summary>
        /// TCP client
        /// </summary>
        TcpClient client;

        /// <summary>
        /// Secure TCP stream
        /// </summary>
        SslStream secureStream;

        /// <summary>
        /// Buffer processor for income messages
        /// </summary>
        miriNexInputBufferedProcessor inputProcessor;

        /// <summary>
        /// Buffer processor for output messages
        /// </summary>
        miriNexOutputBufferedProcessor outputProcessor;

        /// <summary>
        /// Token source for connections
        /// </summary>
        CancellationTokenSource cancellationTokenSource;

        /// <summary>
        /// Session status indicator. If <see langword="true"/>, session is started
        /// </summary>
        public bool IsSessionActive => client?.Connected ?? false;

        /// <summary>
        /// This event is triggered when new date received
        /// </summary>
        public event Action<ProtoMessage> DataReceived;

        /// <summary>
        /// Creating TCP client
        /// </summary>
        /// <param name="host"> host url name </param>
        /// <param name="port"> port number </param>
        public void Connect(string host, int port)
        {
            client = new TcpClient(host, port);
            secureStream = new SslStream(client.GetStream(), false, ValidateServerCertificate, null);
            secureStream.AuthenticateAsClient(host);

            // create all task threads
            cancellationTokenSource = new();
            inputProcessor = new();
            inputProcessor.DataReceived += InputProcessor_DataReceived;
            inputProcessor.Start();

            outputProcessor = new(secureStream);
            outputProcessor.Start();

            // receiving data must work constantly, so we create it as long term task
            Task.Factory.StartNew(ListenLoop, cancellationTokenSource.Token, TaskCreationOptions.LongRunning, TaskScheduler.Default);
        }

        /// <summary>
        /// Disconnecting TCP
        /// </summary>
        public void Disconnect()
        {
            if (cancellationTokenSource is not null)
            {
                cancellationTokenSource.Cancel();
                cancellationTokenSource.Dispose();
                cancellationTokenSource = null;
            }

            if (inputProcessor is not null)
            {
                inputProcessor.Stop();
                inputProcessor.DataReceived -= InputProcessor_DataReceived;
            }

            outputProcessor?.Stop();

            secureStream?.Dispose();
            secureStream = null;

            client?.Close();
            client = null;
        }

        /// <summary>
        /// Sending new commends
        /// </summary>
        /// <param name="protoMessage"> new command </param>
        public void SendMessage(ProtoMessage protoMessage)
        {
            try
            {
                byte[] msg;
                using (MemoryStream stream = new())
                {
                    ProtoBuf.Serializer.Serialize(stream, protoMessage);
                    msg = stream.ToArray();
                }

                // check before sending command
                if (msg is null || msg.Length == 0)
                {
                    Core.Instance.Loggers.Log("ProtoMessage serialization error", LoggingLevel.Error);
                    return;
                }

                // push command in queue
                outputProcessor.Push(msg);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
            }
        }

        /// <summary>
        /// A method for receiving messages sent later by server with some delay
        /// </summary>
        void ListenLoop()
        {
            try
            {

                // infinity loop until all tasks are stopped
                while (!cancellationTokenSource.IsCancellationRequested && client.Connected)
                {
                    System.Threading.Thread.Sleep(1);
                    // waiting for package length data and reverse
                    byte[] dataTransmitted = new byte[4];
                    int offset = 0;
                    do
                    {
                        System.Threading.Thread.Sleep(0);
                        int read = secureStream.Read(dataTransmitted, offset, dataTransmitted.Length - offset);
                        if (read == 0)
                            return;
                        offset += read;
                    } while (offset < dataTransmitted.Length);

                    int data_length = BitConverter.ToInt32(dataTransmitted.AsEnumerable().Reverse().ToArray(), 0);

                    // waiting for package data
                    if (data_length > 0)
                    {
                        byte[] data = new byte[data_length];
                        offset = 0;

                        do
                        {
                            System.Threading.Thread.Sleep(0);
                            int read = secureStream.Read(data, offset, data.Length - offset);
                            if (read == 0)
                                return;
                            offset += read;
                        } while (offset < data_length);

                        inputProcessor.Push(data);
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex.Message, LoggingLevel.System);
            }
        }

        /// <summary>
        /// A method for sending commands to a new data receiving event with previous deserialization
        /// </summary>
        /// <param name="data"> message </param>
        void InputProcessor_DataReceived(byte[] data)
        {
            var message = ProtoFactory.Deserialize<ProtoMessage>(data);
            if (message is null)
                return;

            DataReceived?.Invoke(message);
        }

        /// <summary>
        /// A method for server certificate validation
        /// </summary>
        static bool ValidateServerCertificate(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            if (sslPolicyErrors == SslPolicyErrors.None)
                return true;

            return false;
        }
    }


    /// <summary>
    /// Implements input messages processor with buffer
    /// </summary>
    sealed class miriNexInputBufferedProcessor : BufferedProcessor<byte[]>
    {
        #region Events

        /// <summary>
        /// Event raised then new data received
        /// </summary>
        public event Action<byte[]> DataReceived;

        #endregion Events


        #region Protected methods (imports from BufferedProcessor)

        /// <summary>
        /// An inherited method for buffered data which sends it in event
        /// </summary>
        /// <param name="subject"> message </param>
        protected override void Process(byte[] subject)
        {
            DataReceived?.Invoke(subject);
        }

        #endregion Protected methods (imports from BufferedProcessor)
    }


    /// <summary>
    /// Implements output messages processor with buffer 
    /// </summary>
    sealed class miriNexOutputBufferedProcessor : BufferedProcessor<byte[]>
    {
        #region Constructor

        /// <summary>
        /// Sets the base with input secureStream
        /// </summary>
        /// <param name="secureStream"> (used below in Process()) </param>
        public miriNexOutputBufferedProcessor(SslStream secureStream)
        {
            this.secureStream = secureStream;
        }

        #endregion Constructor


        #region Fields

        /// <summary>
        /// Secure TCP stream
        /// </summary>
        readonly SslStream secureStream;

        #endregion Fields


        #region Protected methods (imports from BufferedProcessor)

        /// <summary>
        /// An inherited method for buffered data which writes the message length and the message to the secure stream
        /// </summary>
        /// <param name="subject"> message </param>
        protected override void Process(byte[] subject)
        {
            try
            {
                byte[] messageLength = BitConverter.GetBytes(subject.Length).AsEnumerable().Reverse().ToArray();
                secureStream.Write(messageLength);
                secureStream.Write(subject);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex.Message, LoggingLevel.System);
            }
        }

        #endregion Protected methods (imports from BufferedProcessor)
    }
}

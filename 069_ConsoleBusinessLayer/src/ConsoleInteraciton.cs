/*
 * Runs a TCP server for console clients. It turns each incoming packet into a backtesting request
 * and raises it as an event, and it queues outgoing transport messages and sends each one to every
 * connected client. StartListeningSocket must run first: it reads the listening endpoint from the
 * command-line options, starts the accept loop and starts the send buffer. The accept loop, the
 * state handler, Disconnect and the sender all share one list of accepted streams, and each of
 * them locks that same list object.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using AlvoTo.Modules.ServerStream;
using AlvoTo.Modules.ServerStream.PacketSeparators;
using ConsoleStartup;
using CommandLine;
using TradingPlatform.BusinessLayer.Utils;
using ConsoleTransportProtocol;
using AlvoTo.Modules.ServerStream.Sockets;
using System.Diagnostics.Tracing;

namespace Console.BusinessLayer
{
    internal sealed class ConsoleInteraciton
    {
        /// <summary>
        /// Raised on the receive path once for each packet that deserializes; if a handler throws,
        /// the receive handler catches and logs the exception.
        /// </summary>
        public event Action<BacktestingRequestBase> MessageReceived;
        private Socket listener;
        /// <summary>
        /// This same list instance is passed to MessageSenderBuffer, so both classes lock on it and
        /// see streams as they are added and removed here.
        /// </summary>
        private List<IStream> consoleStreams;
        private readonly BufferedProcessor<TransportMessage> bufferedProcessor;

        public ConsoleInteraciton()
        {
            consoleStreams = new List<IStream>();
            bufferedProcessor = new MessageSenderBuffer(consoleStreams);
        }

        public void StartListeningSocket()
        {
            // A parse failure leaves this null; only the first error is printed, and the exception
            // below then stops startup.
            ConsoleStartupOptions sturtupOptions = null;
            _ = Parser.Default.ParseArguments<ConsoleStartupOptions>(Environment.GetCommandLineArgs())
                          .WithParsed(o => { sturtupOptions = o; })
                          .WithNotParsed(errs => { System.Console.WriteLine(errs.FirstOrDefault()); });

            if (sturtupOptions == null)
                throw new Exception("No startup options");

            if (!IPAddress.TryParse(sturtupOptions.SocketAddress, out IPAddress ipAddress))
                ipAddress = IPAddress.Parse("127.0.0.1");

            IPEndPoint ep = new IPEndPoint(ipAddress, sturtupOptions.SocketPort);

            listener = new Socket(ipAddress.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
            listener.Bind(ep);
            // Allows a backlog of 10 pending connections.
            listener.Listen(10);

            System.Console.WriteLine("Waiting for a connection...");

            // Accept blocks, so the loop runs on its own task; a failed accept is logged and the
            // loop goes on.
            Task.Factory.StartNew(() =>
            {
                while (true)
                {
                    try
                    {
                        Socket clientSocket = listener.Accept();
                        System.Console.WriteLine($"Connection accept, {clientSocket.LocalEndPoint}");
                        SyncSocketStream<ProtobufPacketSeparator> stream = new SyncSocketStream<ProtobufPacketSeparator>()
                        {
                            Socket = clientSocket
                        };
                        // The handlers are attached before the stream joins the shared list.
                        stream.DataReceived += ClientConnection_DataReceived;
                        stream.StateChanged += ClientConnection_StateChanged;
                        lock (consoleStreams)
                            consoleStreams.Add(stream);
                    }
                    catch (Exception ex)
                    {
                        System.Console.WriteLine(ex);
                        TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex);
                    }
                }
            });

            // Starts the buffered sender that SendMessage feeds.
            this.bufferedProcessor.Start();
        }

        public void Disconnect()
        {
            // The sender stops first so that no broadcast runs while the streams are being
            // disconnected.
            bufferedProcessor.Stop();
            IStream[] streams;
            // The loop below works on a copy of the list. Removals made by the state handler
            // during a disconnect therefore can't change the collection being enumerated.
            lock (consoleStreams)
                streams = consoleStreams.ToArray();
            foreach (var item in streams)
                item.Disconnect();

            lock (consoleStreams)
                consoleStreams.Clear();
        }

        private void ClientConnection_StateChanged(object sender, StreamEventArgs e)
        {
            System.Console.WriteLine($"Socket state changed : {e.StreamState}");
            // Only a disconnect detaches the handlers and removes the stream from the shared list,
            // so later broadcasts skip it.
            if (e.StreamState == StreamState.Disconnected)
            {
                var socketConnect = sender as IStream;
                if (socketConnect != null)
                {
                    socketConnect.DataReceived -= ClientConnection_DataReceived;
                    socketConnect.StateChanged -= ClientConnection_StateChanged;
                    lock (this.consoleStreams)
                        this.consoleStreams.Remove(socketConnect);
                }
            }
        }

        private void ClientConnection_DataReceived(object sender, StreamEventArgs e)
        {
            try
            {
                // Skips the first four bytes of each packet, so deserialization starts right after
                // them.
                byte[] data = e.Data.Skip(4).ToArray();
                using (MemoryStream stream = new MemoryStream(data))
                {
                    // Uses the default protobuf serializer, not the custom model that the sender
                    // builds.
                    var message = ProtoBuf.Serializer.Deserialize<BacktestingRequestBase>(stream);
                    MessageReceived?.Invoke(message);
                }
            }
            catch (Exception ex)
            {
                System.Console.WriteLine(ex);
                TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex);
            }
        }

        public void SendMessage(TransportMessage transportMessage)
        {
            // Only queues the message; serialization and sending happen in
            // MessageSenderBuffer.Process.
            this.bufferedProcessor.Push(transportMessage);
        }
    }

    /// <summary>
    /// Serializes each queued transport message with its own protobuf model, adds a length header
    /// and sends the packet to every stream in the shared list.
    /// </summary>
    internal sealed class MessageSenderBuffer : BufferedProcessor<TransportMessage>
    {
        private readonly ProtoBuf.Meta.RuntimeTypeModel protoSerializer;
        public MessageSenderBuffer(IEnumerable<IStream> consoleStreams)
        {
            protoSerializer = ProtoBuf.Meta.RuntimeTypeModel.Create();
            // Keeps whether each DateTime is UTC or local when it is serialized.
            protoSerializer.IncludeDateTimeKind = true;
            // Tags 1 to 5 let a CustomMessage field carry any of these derived types; the tags are
            // written into the data, so changing them changes the wire format.
            protoSerializer[typeof(TradingPlatform.BusinessLayer.Integration.CustomMessage)].AddSubType(1, typeof(StrategyLogCustomMessage));
            protoSerializer[typeof(TradingPlatform.BusinessLayer.Integration.CustomMessage)].AddSubType(2, typeof(StrategyMetricsCustomMessage));
            protoSerializer[typeof(TradingPlatform.BusinessLayer.Integration.CustomMessage)].AddSubType(3, typeof(EmulatorBasedHelper.CustomMessages.CustomMessageAllQuotesHaveBeenSent));
            protoSerializer[typeof(TradingPlatform.BusinessLayer.Integration.CustomMessage)].AddSubType(4, typeof(EmulatorBasedHelper.CustomMessages.CustomMessageEmulatorProgress));
            protoSerializer[typeof(TradingPlatform.BusinessLayer.Integration.CustomMessage)].AddSubType(5, typeof(BacktestingResultCustormMessage));

            this.consoleStreams = consoleStreams;
        }

        private readonly IEnumerable<IStream> consoleStreams;

        protected override void Process(TransportMessage tMsg)
        {
            try
            {
                byte[] data;
                using (var stream = new MemoryStream())
                {
                    protoSerializer.Serialize(stream, tMsg);
                    data = stream.ToArray();
                }

                // An empty result is reported by the name of whichever inner message is set, and
                // nothing is sent.
                if (data == null || data.Length == 0)
                {
                    Type messageType = tMsg.StandartMessage?.GetType() ?? tMsg.BacktestingCustormMessage?.GetType();
                    System.Console.WriteLine(messageType?.Name + " serialization error");
                    return;
                }

                byte[] dataWithHeader = ProtobufPacketSeparator.AddDataLengthToHeader(data);
                SendBytes(dataWithHeader);
            }
            catch (Exception ex)
            {
                // The exception is logged here and not rethrown.
                TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex);
            }
        }

        private void SendBytes(byte[] data)
        {
            // Locks the same list object that ConsoleInteraciton locks, so no stream can be added
            // or removed during a broadcast.
            lock (this.consoleStreams)
            {
                foreach (IStream conStream in this.consoleStreams.ToArray())
                    conStream.SendData(data);
            }
        }
    }
}

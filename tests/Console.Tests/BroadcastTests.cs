using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using AlvoTo.Modules.ServerStream;
using AlvoTo.Modules.ServerStream.PacketSeparators;
using AlvoTo.Modules.ServerStream.Sockets;
using Console.BusinessLayer;
using ConsoleTransportProtocol;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace Console.Tests;

public class BroadcastTests
{
    [Fact]
    public void AStrategyLogMessageReachesEveryConnectedConsoleFramed()
    {
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;

        var consoleStreams = new List<IStream>();
        var received = new BlockingCollection<byte[]>();
        var clients = new List<SyncSocketStream<ProtobufPacketSeparator>>();
        for (int i = 0; i < 2; i++)
        {
            var client = new SyncSocketStream<ProtobufPacketSeparator>();
            client.DataReceived += (_, e) => received.Add(e.Data);
            client.Connect(new IPEndPoint(IPAddress.Loopback, port));
            clients.Add(client);
            consoleStreams.Add(new SyncSocketStream<ProtobufPacketSeparator> { Socket = listener.AcceptSocket() });
        }

        var sender = new MessageSenderBuffer(consoleStreams);
        sender.Start();
        sender.Push(new TransportMessage
        {
            StandartMessage = new StrategyLogCustomMessage { Event = "strategy said", EventType = LoggingLevel.Trading, Time = new DateTime(2026, 1, 2, 3, 4, 5, DateTimeKind.Utc) }
        });

        // The client side reads with the same sub-type numbering as the console writes.
        var model = ProtoBuf.Meta.RuntimeTypeModel.Create();
        model.IncludeDateTimeKind = true;
        model[typeof(CustomMessage)].AddSubType(1, typeof(StrategyLogCustomMessage));
        model[typeof(CustomMessage)].AddSubType(2, typeof(StrategyMetricsCustomMessage));

        for (int i = 0; i < 2; i++)
        {
            Assert.True(received.TryTake(out var packet, 60000));
            Assert.Equal(packet.Length - 4, BitConverter.ToInt32(packet, 0));
            using var stream = new MemoryStream(packet.Skip(4).ToArray());
            var message = (TransportMessage)model.Deserialize(stream, null, typeof(TransportMessage));
            var log = Assert.IsType<StrategyLogCustomMessage>(message.StandartMessage);
            Assert.Equal("strategy said", log.Event);
            Assert.Equal(LoggingLevel.Trading, log.EventType);
        }

        sender.Stop();
        clients.ForEach(c => c.Disconnect());
        listener.Stop();
    }
}

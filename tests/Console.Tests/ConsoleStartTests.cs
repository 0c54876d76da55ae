using System.Net;
using System.Net.Sockets;
using AlvoTo.Modules.ServerStream.PacketSeparators;
using ConsoleTransportProtocol;
using TradingPlatform.BusinessLayer;

namespace Console.Tests;

public class ConsoleStartTests
{
    private static Socket ConnectTo(int port)
    {
        var socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
        socket.Connect(new IPEndPoint(IPAddress.Loopback, port));
        return socket;
    }

    private static void SendFramed(Socket socket, BacktestingRequestBase request)
    {
        using var stream = new MemoryStream();
        ProtoBuf.Serializer.Serialize(stream, request);
        socket.Send(ProtobufPacketSeparator.AddDataLengthToHeader(stream.ToArray()));
    }

    [Fact]
    public void StartsListeningAndAcceptsAConsole()
    {
        using var console = ConsoleProcess.StartListening(out int port);

        using var client = ConnectTo(port);
        Assert.True(console.WaitForOutput("Connection accept"), console.Output);
    }

    [Theory]
    [InlineData("--address", "127.0.0.1")]
    [InlineData("--address", "127.0.0.1", "--port", "abc")]
    public void StartFailsAndPrintsTheParseErrorWithoutAValidPort(params string[] args)
    {
        using var console = new ConsoleProcess(args);
        Assert.True(console.Process.WaitForExit(60000));
        Assert.NotEqual(0, console.Process.ExitCode);
        Assert.Contains("ERROR(S)", console.Output);
        Assert.DoesNotContain("Waiting for a connection", console.Output);
    }

    [Fact]
    public void UnknownStrategyIsLoggedAndDroppedAndTheConsoleKeepsListening()
    {
        using var console = ConsoleProcess.StartListening(out int port);

        using var client = ConnectTo(port);
        SendFramed(client, new BacktestingRequestStartBacktesting
        {
            BackTestingParameters = new BactestingParameters(),
            StrategyParameters = new StrategyParameters { StrategyKey = "No.Such.Strategy|Nowhere" },
            SelectedTimeZone = new SettingItemTimeZone("TimeZone", TradingPlatform.BusinessLayer.TimeZone.Utc)
        });
        Assert.True(console.WaitForOutput("Strategy was not found"), console.Output);

        using var second = ConnectTo(port);
        Assert.True(console.WaitForOutput("Connection accept", times: 2), console.Output);
        Assert.False(console.Process.HasExited);
    }

    [Fact]
    public void StopRequestEndsTheProcess()
    {
        using var console = ConsoleProcess.StartListening(out int port);

        using var client = ConnectTo(port);
        SendFramed(client, new BacktestingRequestStopBacktesting());

        Assert.True(console.Process.WaitForExit(60000), console.Output);
        Assert.Equal(0, console.Process.ExitCode);
    }
}

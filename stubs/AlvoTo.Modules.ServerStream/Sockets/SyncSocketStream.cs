// Stand-in for the socket-stream library (AlvoTo.Modules.ServerStream) that is not in the repository.
using System.Net;
using System.Net.Sockets;
using AlvoTo.Modules.ServerStream.PacketSeparators;

namespace AlvoTo.Modules.ServerStream.Sockets;

/// <summary>
/// A packet stream over a TCP socket: sends block until written; a background thread reads and raises DataReceived
/// for each whole packet that T cuts. Giving it a connected Socket (an accepted one) starts it at once.
/// </summary>
public class SyncSocketStream<T> : IStream where T : PacketSeparator, new()
{
    private readonly object sendLocker = new();
    private readonly T separator;
    private Socket socket;

    public StreamState State { get; private set; } = StreamState.Disconnected;

    public event EventHandler<StreamEventArgs> DataReceived;
    public event EventHandler<StreamEventArgs> StateChanged;

    public SyncSocketStream(T separator = null)
    {
        this.separator = separator ?? new T();
    }

    public Socket Socket
    {
        get => this.socket;
        set
        {
            this.socket = value;
            if (value is { Connected: true })
                this.StartReading();
        }
    }

    public void Connect(EndPoint endPoint)
    {
        this.ChangeState(StreamState.Connecting);
        try
        {
            var newSocket = new Socket(endPoint.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
            newSocket.Connect(endPoint);
            this.Socket = newSocket;
        }
        catch
        {
            this.ChangeState(StreamState.Disconnected);
            throw;
        }
    }

    public void SendData(byte[] data)
    {
        lock (this.sendLocker)
        {
            var current = this.socket;
            if (current == null || this.State != StreamState.Connected)
                return;

            int sent = 0;
            while (sent < data.Length)
                sent += current.Send(data, sent, data.Length - sent, SocketFlags.None);
        }
    }

    public void Disconnect()
    {
        var current = this.socket;
        if (current == null)
            return;

        try
        {
            current.Shutdown(SocketShutdown.Both);
        }
        catch (Exception)
        {
            // already closed by the other end
        }
        current.Close();
        this.ChangeState(StreamState.Disconnected);
    }

    private void StartReading()
    {
        this.ChangeState(StreamState.Connected);
        var current = this.socket;
        var thread = new Thread(() => this.ReadLoop(current)) { IsBackground = true, Name = nameof(SyncSocketStream<T>) };
        thread.Start();
    }

    private void ReadLoop(Socket current)
    {
        var buffer = new byte[64 * 1024];
        try
        {
            while (true)
            {
                int read = current.Receive(buffer);
                if (read <= 0)
                    break;

                foreach (var packet in this.separator.Append(buffer, read))
                {
                    // An accepted socket starts reading before its owner wires DataReceived: a packet that comes
                    // first waits for the handler (up to 5 s) instead of being lost.
                    SpinWait.SpinUntil(() => this.DataReceived != null, 5000);
                    this.DataReceived?.Invoke(this, new StreamEventArgs(this.State, packet));
                }
            }
        }
        catch (Exception)
        {
            // socket closed or broken: the stream ends
        }

        if (ReferenceEquals(current, this.socket))
            this.ChangeState(StreamState.Disconnected);
    }

    private void ChangeState(StreamState state)
    {
        if (this.State == state)
            return;
        this.State = state;
        this.StateChanged?.Invoke(this, new StreamEventArgs(state));
    }
}

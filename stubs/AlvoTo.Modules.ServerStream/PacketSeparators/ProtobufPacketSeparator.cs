// Stand-in for the socket-stream library (AlvoTo.Modules.ServerStream) that is not in the repository.
namespace AlvoTo.Modules.ServerStream.PacketSeparators;

/// <summary>
/// Packets of a 4-byte length header (the body's length, little-endian) followed by the body. A packet is handed on
/// whole, header included.
/// </summary>
public sealed class ProtobufPacketSeparator : PacketSeparator
{
    private const int HEADER_SIZE = 4;
    private readonly List<byte> pending = new();

    public static byte[] AddDataLengthToHeader(byte[] data)
    {
        var result = new byte[HEADER_SIZE + data.Length];
        BitConverter.TryWriteBytes(result.AsSpan(0, HEADER_SIZE), data.Length);
        Buffer.BlockCopy(data, 0, result, HEADER_SIZE, data.Length);
        return result;
    }

    public override IEnumerable<byte[]> Append(byte[] buffer, int count)
    {
        this.pending.AddRange(buffer.Take(count));
        var packets = new List<byte[]>();
        while (this.pending.Count >= HEADER_SIZE)
        {
            int length = BitConverter.ToInt32(this.pending.GetRange(0, HEADER_SIZE).ToArray(), 0);
            if (length < 0)
                throw new InvalidDataException($"Negative packet length {length}");
            if (this.pending.Count < HEADER_SIZE + length)
                break;

            packets.Add(this.pending.GetRange(0, HEADER_SIZE + length).ToArray());
            this.pending.RemoveRange(0, HEADER_SIZE + length);
        }
        return packets;
    }
}

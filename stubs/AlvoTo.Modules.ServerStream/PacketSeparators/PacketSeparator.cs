// Stand-in for the socket-stream library (AlvoTo.Modules.ServerStream) that is not in the repository.
namespace AlvoTo.Modules.ServerStream.PacketSeparators;

/// <summary>Cuts the bytes read from a socket into whole packets; keeps what is left until more bytes come.</summary>
public abstract class PacketSeparator
{
    public abstract IEnumerable<byte[]> Append(byte[] buffer, int count);
}

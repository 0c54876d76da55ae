/*
 * Holds one identifier as both text and a long, which the constructor fills together and implicit
 * conversions read back. A default instance has null text and zero.
 */
namespace DeltaVendor.API.Models;

public struct DeltaIdentifier
{
    private readonly string _id;
    private readonly long _idAsLong;

    internal readonly string Id => _id;
    internal readonly long IdALong => _idAsLong;

    public DeltaIdentifier(long id)
    {
        _id = id.ToString();
        _idAsLong = id;
    }

    public static implicit operator string(DeltaIdentifier identifier) => identifier.Id;

    public static implicit operator long(DeltaIdentifier identifier) => identifier.IdALong;

    public override string ToString() => Id;
}

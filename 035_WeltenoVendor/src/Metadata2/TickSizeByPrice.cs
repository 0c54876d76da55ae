/*
 * Protobuf message of three doubles (tick size, tick value and boundary price). All three are
 * marked required, so each is written even when it is 0.0.
 */
namespace Metadata2
{
  using global::System;
  using global::ProtoBuf;

  [global::ProtoBuf.ProtoContract()]
  public class TickSizeByPrice : IExtensible
  {
    private IExtension __pbn__extensionData;
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"tick_size")]
    public double TickSize { get; set; }

    [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name=@"tick_value")]
    public double TickValue { get; set; }

    [global::ProtoBuf.ProtoMember(3, IsRequired = true, Name=@"boundary_price")]
    public double BoundaryPrice { get; set; }

    /// <summary>
    /// Unknown fields read into this message are kept here and written back on re-serialisation.
    /// </summary>
    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }

}

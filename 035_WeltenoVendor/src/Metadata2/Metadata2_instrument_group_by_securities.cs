/*
 * Defines a lookup by security ids. InstrumentGroupBySecuritiesRequest carries a repeated list of
 * id strings, and InstrumentGroupBySecuritiesReport returns InstrumentGroupItem entries, the same
 * item type the instrument group report uses. Both lists are created with their object and filled
 * in place when decoding.
 */
using System.Collections.Generic;
using global::ProtoBuf;
namespace Metadata2
{
  [global::ProtoBuf.ProtoContract()]
  public class InstrumentGroupBySecuritiesRequest : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    /// <summary>
    /// Each string goes out as its own tag-1 entry in list order. Duplicates are sent exactly as
    /// given, and an empty list sends no field at all.
    /// </summary>
    private readonly global::System.Collections.Generic.List<string> _securityIds = new global::System.Collections.Generic.List<string>();
    [global::ProtoBuf.ProtoMember(1, Name = "security_ids")]
    public global::System.Collections.Generic.List<string> SecurityIds => _securityIds;

  }

  [global::ProtoBuf.ProtoContract()]
  public class InstrumentGroupBySecuritiesReport : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    /// <summary>
    /// Never null; items are appended as decoded, so reading into a reused report adds to what it
    /// already holds.
    /// </summary>
    private readonly global::System.Collections.Generic.List<InstrumentGroupItem> _instruments = new global::System.Collections.Generic.List<InstrumentGroupItem>();
    [global::ProtoBuf.ProtoMember(1, Name = "instruments")]
    public global::System.Collections.Generic.List<InstrumentGroupItem> Instruments => _instruments;

  }

}

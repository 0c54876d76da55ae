/*
 * Protobuf request holding three optional strings: a symbol and two preference strings. Each
 * property reads its nullable backing field and yields "" when that field is null. ShouldSerialize
 * tests the backing field itself, so an explicitly assigned empty string counts as set, but a
 * never-set or reset field does not.
 */
namespace Metadata2
{
  using global::System;
  using global::ProtoBuf;
  using global::System.ComponentModel;

  [global::ProtoBuf.ProtoContract()]
  public class SymbolResolutionRequest : IExtensible
  {
    private IExtension __pbn__extensionData;
    [global::ProtoBuf.ProtoMember(1, Name=@"symbol")]
    [global::System.ComponentModel.DefaultValue("")]
    public string Symbol
    {
      get { return __pbn__Symbol ?? ""; }
      set { __pbn__Symbol = value; }
    }
    /// <summary>
    /// Assigning null through the setter makes the property look unset again, just as calling
    /// ResetSymbol does.
    /// </summary>
    public bool ShouldSerializeSymbol() { return this.__pbn__Symbol != null; }
    public void ResetSymbol() { this.__pbn__Symbol = null; }
    private string __pbn__Symbol;

    [global::ProtoBuf.ProtoMember(2, Name=@"preferred_types")]
    [global::System.ComponentModel.DefaultValue("")]
    public string PreferredTypes
    {
      get { return __pbn__PreferredTypes ?? ""; }
      set { __pbn__PreferredTypes = value; }
    }
    /// <summary>
    /// The same presence rule as Symbol applies to this field and to PreferredCountries below.
    /// </summary>
    public bool ShouldSerializePreferredTypes() { return this.__pbn__PreferredTypes != null; }
    public void ResetPreferredTypes() { this.__pbn__PreferredTypes = null; }
    private string __pbn__PreferredTypes;

    [global::ProtoBuf.ProtoMember(3, Name=@"preferred_countries")]
    [global::System.ComponentModel.DefaultValue("")]
    public string PreferredCountries
    {
      get { return __pbn__PreferredCountries ?? ""; }
      set { __pbn__PreferredCountries = value; }
    }
    public bool ShouldSerializePreferredCountries() { return this.__pbn__PreferredCountries != null; }
    public void ResetPreferredCountries() { this.__pbn__PreferredCountries = null; }
    private string __pbn__PreferredCountries;

    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }
}

/*
 * Represents a number as a protobuf-net message of two ZigZag-encoded integers, a long significand
 * and an int exponent. Each has a nullable backing field that its ShouldSerialize method checks to
 * report whether a value was assigned. The getters report 0 when none was, the same value
 * DefaultValue names.
 */
using ProtoBuf;

namespace Quarevia
{
    [ProtoContract()]
    public class Decimal : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [global::ProtoBuf.ProtoMemberAttribute(1, IsRequired = false, Name = @"significand", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        [global::System.ComponentModel.DefaultValue(default(long))]
        public long Significand
        {
            get => __pbn__Significand ?? default(long);
            set => __pbn__Significand = value;
        }
        public bool ShouldSerializeSignificand() => __pbn__Significand != null;
        public void ResetSignificand() => __pbn__Significand = null;
        /// <summary>
        /// Null means unset; ResetSignificand returns it here, after which the getter reports 0 and
        /// ShouldSerializeSignificand turns false.
        /// </summary>
        private long? __pbn__Significand;

        [global::ProtoBuf.ProtoMemberAttribute(2, IsRequired = false, Name = @"exponent", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        [global::System.ComponentModel.DefaultValue(default(int))]
        public int Exponent
        {
            get => __pbn__Exponent ?? default(int);
            set => __pbn__Exponent = value;
        }
        public bool ShouldSerializeExponent() => __pbn__Exponent != null;
        public void ResetExponent() => __pbn__Exponent = null;
        private int? __pbn__Exponent;
    }
}

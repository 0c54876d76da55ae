/*
 * Holds one order-activation record as a protocol buffers message and converts it to and from the
 * binary wire format. The eight scalar fields record presence as bits in _hasBits0, and the four
 * nested-message fields record it by being non-null. Writing, sizing, merging and hashing all test
 * presence the same way, so a field counts only when its bit is set or its reference is non-null.
 * Writing runs WriteTo → InternalWriteTo, and reading runs MergeFrom(CodedInputStream) →
 * InternalMergeFrom. CalculateSize must add up exactly the bytes InternalWriteTo emits. Tags the
 * reader does not recognise are kept in _unknownFields and written back out, so they survive a
 * read-and-write round trip.
 */
#region Designer generated code

using pb = global::Google.Protobuf;
using pbr = global::Google.Protobuf.Reflection;

namespace T4Proto.V1.Orderrouting
{
    /// <summary>
    /// The debugger shows the JSON text produced by ToString instead of the type name.
    /// </summary>
    [global::System.Diagnostics.DebuggerDisplay("{ToString(),nq}")]
    public sealed class OrderActivation : pb::IMessage<OrderActivation>
        , pb::IBufferMessage
    {
        /// <summary>
        /// The factory lambda gives the shared parser a fresh, empty instance for each parse, and
        /// the parse then fills it in through MergeFrom.
        /// </summary>
        private static readonly pb::MessageParser<OrderActivation> _parser = new pb::MessageParser<OrderActivation>(() => new OrderActivation());
        /// <summary>
        /// Stays null until an unrecognised tag is read or merged in; the write, size, equality and
        /// hash code all allow for null here.
        /// </summary>
        private pb::UnknownFieldSet _unknownFields;
        /// <summary>
        /// Presence mask for the scalar fields: 1 SubmitDelayMs, 2 CancelDelayMs, 4
        /// ActivationCancelDelayMs, 8 Mode, 16 Volume, 32 BidOffer, 64 Implied, 128 QueueSubmit.
        /// </summary>
        private int _hasBits0;

        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public static pb::MessageParser<OrderActivation> Parser { get { return _parser; } }

        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public static pbr::MessageDescriptor Descriptor {
            // Index 0 picks the first message type registered in the OrderroutingReflection file
            // descriptor.
            get { return global::T4Proto.V1.Orderrouting.OrderroutingReflection.Descriptor.MessageTypes[0]; }
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        pbr::MessageDescriptor pb::IMessage.Descriptor {
            get { return Descriptor; }
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public OrderActivation() {
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public OrderActivation(OrderActivation other) : this() {
            // The presence bits are copied along with the raw backing fields. A value left behind
            // a cleared bit is copied too, but the getters still hide it, so a cleared field stays
            // cleared in the copy.
            _hasBits0 = other._hasBits0;
            // Nested messages are cloned rather than shared, so later changes to one instance's
            // Timestamp or Price do not show up in the other.
            submitTime_ = other.submitTime_ != null ? other.submitTime_.Clone() : null;
            submitDelayMs_ = other.submitDelayMs_;
            cancelTime_ = other.cancelTime_ != null ? other.cancelTime_.Clone() : null;
            cancelDelayMs_ = other.cancelDelayMs_;
            activationCancelTime_ = other.activationCancelTime_ != null ? other.activationCancelTime_.Clone() : null;
            activationCancelDelayMs_ = other.activationCancelDelayMs_;
            mode_ = other.mode_;
            price_ = other.price_ != null ? other.price_.Clone() : null;
            volume_ = other.volume_;
            bidOffer_ = other.bidOffer_;
            implied_ = other.implied_;
            queueSubmit_ = other.queueSubmit_;
            // Unknown fields are cloned as well, so the copy writes out the same unrecognised data
            // as the source.
            _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public OrderActivation Clone() {
            // Returns a deep copy by going through the copy constructor.
            return new OrderActivation(this);
        }

        /// <summary>Field number for the "submit_time" field.</summary>
        public const int SubmitTimeFieldNumber = 1;
        /// <summary>
        /// A message-typed field has no presence bit: null means absent, and any non-null value,
        /// even an empty Timestamp, is written out.
        /// </summary>
        private global::Google.Protobuf.WellKnownTypes.Timestamp submitTime_;

        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public global::Google.Protobuf.WellKnownTypes.Timestamp SubmitTime {
            get { return submitTime_; }
            set {
                // Assigning null removes the field from the output, the size and the hash code.
                submitTime_ = value;
            }
        }

        /// <summary>Field number for the "submit_delay_ms" field.</summary>
        public const int SubmitDelayMsFieldNumber = 2;
        /// <summary>
        /// Returned whenever bit 1 of _hasBits0 is clear.
        /// </summary>
        private readonly static long SubmitDelayMsDefaultValue = 0L;

        private long submitDelayMs_;
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public long SubmitDelayMs {
            // For example, on a new instance _hasBits0 is 0, so 0 & 1 == 0 and the getter returns
            // 0L whatever submitDelayMs_ holds.
            get { if ((_hasBits0 & 1) != 0) { return submitDelayMs_; } else { return SubmitDelayMsDefaultValue; } }
            set {
                // Setting the bit even for 0 marks the field present, so a 0 is still written as
                // tag 16 followed by one zero byte instead of being left out.
                _hasBits0 |= 1;
                submitDelayMs_ = value;
            }
        }
        /// <summary>Gets whether the "submit_delay_ms" field is set</summary>
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public bool HasSubmitDelayMs {
            get { return (_hasBits0 & 1) != 0; }
        }
        /// <summary>Clears the value of the "submit_delay_ms" field</summary>
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public void ClearSubmitDelayMs() {
            // ~1 clears only bit 1. submitDelayMs_ keeps its old value, but the getter now returns
            // the default and the field is no longer written, sized or hashed.
            _hasBits0 &= ~1;
        }

        /// <summary>Field number for the "cancel_time" field.</summary>
        public const int CancelTimeFieldNumber = 3;
        private global::Google.Protobuf.WellKnownTypes.Timestamp cancelTime_;

        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public global::Google.Protobuf.WellKnownTypes.Timestamp CancelTime {
            get { return cancelTime_; }
            set {
                cancelTime_ = value;
            }
        }

        /// <summary>Field number for the "cancel_delay_ms" field.</summary>
        public const int CancelDelayMsFieldNumber = 4;
        private readonly static long CancelDelayMsDefaultValue = 0L;

        private long cancelDelayMs_;
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public long CancelDelayMs {
            // Same pattern as SubmitDelayMs, but on bit 2 of _hasBits0.
            get { if ((_hasBits0 & 2) != 0) { return cancelDelayMs_; } else { return CancelDelayMsDefaultValue; } }
            set {
                _hasBits0 |= 2;
                cancelDelayMs_ = value;
            }
        }
        /// <summary>Gets whether the "cancel_delay_ms" field is set</summary>
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public bool HasCancelDelayMs {
            get { return (_hasBits0 & 2) != 0; }
        }
        /// <summary>Clears the value of the "cancel_delay_ms" field</summary>
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public void ClearCancelDelayMs() {
            _hasBits0 &= ~2;
        }

        /// <summary>Field number for the "activation_cancel_time" field.</summary>
        public const int ActivationCancelTimeFieldNumber = 5;
        private global::Google.Protobuf.WellKnownTypes.Timestamp activationCancelTime_;

        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public global::Google.Protobuf.WellKnownTypes.Timestamp ActivationCancelTime {
            get { return activationCancelTime_; }
            set {
                activationCancelTime_ = value;
            }
        }

        /// <summary>Field number for the "activation_cancel_delay_ms" field.</summary>
        public const int ActivationCancelDelayMsFieldNumber = 6;
        private readonly static long ActivationCancelDelayMsDefaultValue = 0L;

        private long activationCancelDelayMs_;
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public long ActivationCancelDelayMs {
            // Uses bit 4 of _hasBits0 to record presence.
            get { if ((_hasBits0 & 4) != 0) { return activationCancelDelayMs_; } else { return ActivationCancelDelayMsDefaultValue; } }
            set {
                _hasBits0 |= 4;
                activationCancelDelayMs_ = value;
            }
        }
        /// <summary>Gets whether the "activation_cancel_delay_ms" field is set</summary>
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public bool HasActivationCancelDelayMs {
            get { return (_hasBits0 & 4) != 0; }
        }
        /// <summary>Clears the value of the "activation_cancel_delay_ms" field</summary>
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public void ClearActivationCancelDelayMs() {
            _hasBits0 &= ~4;
        }

        /// <summary>Field number for the "mode" field.</summary>
        public const int ModeFieldNumber = 7;
        /// <summary>
        /// MarketMode.Undefined is returned whenever bit 8 is clear.
        /// </summary>
        private readonly static global::T4Proto.V1.Common.MarketMode ModeDefaultValue = global::T4Proto.V1.Common.MarketMode.Undefined;

        private global::T4Proto.V1.Common.MarketMode mode_;
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public global::T4Proto.V1.Common.MarketMode Mode {
            // Uses bit 8 of _hasBits0; the setter stores any MarketMode value, named or not.
            get { if ((_hasBits0 & 8) != 0) { return mode_; } else { return ModeDefaultValue; } }
            set {
                _hasBits0 |= 8;
                mode_ = value;
            }
        }
        /// <summary>Gets whether the "mode" field is set</summary>
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public bool HasMode {
            get { return (_hasBits0 & 8) != 0; }
        }
        /// <summary>Clears the value of the "mode" field</summary>
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public void ClearMode() {
            _hasBits0 &= ~8;
        }

        /// <summary>Field number for the "price" field.</summary>
        public const int PriceFieldNumber = 8;
        /// <summary>
        /// Nested Price message; null means absent, as with the Timestamp fields.
        /// </summary>
        private global::T4Proto.V1.Common.Price price_;

        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public global::T4Proto.V1.Common.Price Price {
            get { return price_; }
            set {
                price_ = value;
            }
        }

        /// <summary>Field number for the "volume" field.</summary>
        public const int VolumeFieldNumber = 9;
        private readonly static int VolumeDefaultValue = 0;

        private int volume_;
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public int Volume {
            // Uses bit 16 of _hasBits0.
            get { if ((_hasBits0 & 16) != 0) { return volume_; } else { return VolumeDefaultValue; } }
            set {
                _hasBits0 |= 16;
                volume_ = value;
            }
        }
        /// <summary>Gets whether the "volume" field is set</summary>
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public bool HasVolume {
            get { return (_hasBits0 & 16) != 0; }
        }
        /// <summary>Clears the value of the "volume" field</summary>
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public void ClearVolume() {
            _hasBits0 &= ~16;
        }

        /// <summary>Field number for the "bid_offer" field.</summary>
        public const int BidOfferFieldNumber = 10;
        private readonly static global::T4Proto.V1.Common.BidOffer BidOfferDefaultValue = global::T4Proto.V1.Common.BidOffer.Undefined;

        private global::T4Proto.V1.Common.BidOffer bidOffer_;
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public global::T4Proto.V1.Common.BidOffer BidOffer {
            // Uses bit 32 of _hasBits0; BidOffer.Undefined is returned when the bit is clear.
            get { if ((_hasBits0 & 32) != 0) { return bidOffer_; } else { return BidOfferDefaultValue; } }
            set {
                _hasBits0 |= 32;
                bidOffer_ = value;
            }
        }
        /// <summary>Gets whether the "bid_offer" field is set</summary>
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public bool HasBidOffer {
            get { return (_hasBits0 & 32) != 0; }
        }
        /// <summary>Clears the value of the "bid_offer" field</summary>
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public void ClearBidOffer() {
            _hasBits0 &= ~32;
        }

        /// <summary>Field number for the "implied" field.</summary>
        public const int ImpliedFieldNumber = 11;
        private readonly static bool ImpliedDefaultValue = false;

        private bool implied_;
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public bool Implied {
            // Uses bit 64 of _hasBits0; an unset field reads as false.
            get { if ((_hasBits0 & 64) != 0) { return implied_; } else { return ImpliedDefaultValue; } }
            set {
                _hasBits0 |= 64;
                implied_ = value;
            }
        }
        /// <summary>Gets whether the "implied" field is set</summary>
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public bool HasImplied {
            get { return (_hasBits0 & 64) != 0; }
        }
        /// <summary>Clears the value of the "implied" field</summary>
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public void ClearImplied() {
            _hasBits0 &= ~64;
        }

        /// <summary>Field number for the "queue_submit" field.</summary>
        public const int QueueSubmitFieldNumber = 12;
        private readonly static bool QueueSubmitDefaultValue = false;

        private bool queueSubmit_;
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public bool QueueSubmit {
            // Uses bit 128 of _hasBits0, the highest bit in use, so the eight scalar fields fill
            // the low byte of the mask.
            get { if ((_hasBits0 & 128) != 0) { return queueSubmit_; } else { return QueueSubmitDefaultValue; } }
            set {
                _hasBits0 |= 128;
                queueSubmit_ = value;
            }
        }
        /// <summary>Gets whether the "queue_submit" field is set</summary>
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public bool HasQueueSubmit {
            get { return (_hasBits0 & 128) != 0; }
        }
        /// <summary>Clears the value of the "queue_submit" field</summary>
        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public void ClearQueueSubmit() {
            _hasBits0 &= ~128;
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public override bool Equals(object other) {
            // The 'as' cast turns a non-OrderActivation argument into null, and the typed overload
            // returns false for null.
            return Equals(other as OrderActivation);
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public bool Equals(OrderActivation other) {
            if (ReferenceEquals(other, null)) {
                return false;
            }
            if (ReferenceEquals(other, this)) {
                return true;
            }
            // The static object.Equals accepts null on either side: two absent Timestamps compare
            // equal, and one absent with one present compare unequal.
            if (!object.Equals(SubmitTime, other.SubmitTime)) return false;
            // Scalars are compared through their getters. So a field that was never set and one
            // set explicitly to its default compare equal; for example, a new instance equals one
            // whose SubmitDelayMs was set to 0.
            if (SubmitDelayMs != other.SubmitDelayMs) return false;
            if (!object.Equals(CancelTime, other.CancelTime)) return false;
            if (CancelDelayMs != other.CancelDelayMs) return false;
            if (!object.Equals(ActivationCancelTime, other.ActivationCancelTime)) return false;
            if (ActivationCancelDelayMs != other.ActivationCancelDelayMs) return false;
            if (Mode != other.Mode) return false;
            if (!object.Equals(Price, other.Price)) return false;
            if (Volume != other.Volume) return false;
            if (BidOffer != other.BidOffer) return false;
            if (Implied != other.Implied) return false;
            if (QueueSubmit != other.QueueSubmit) return false;
            // With two arguments this calls the static object.Equals, which does not throw when
            // either unknown-field set is null.
            return Equals(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public override int GetHashCode() {
            // Starts from 1 and XORs in the hash of each present field only, so absent fields add
            // nothing.
            int hash = 1;
            if (submitTime_ != null) hash ^= SubmitTime.GetHashCode();
            if (HasSubmitDelayMs) hash ^= SubmitDelayMs.GetHashCode();
            if (cancelTime_ != null) hash ^= CancelTime.GetHashCode();
            if (HasCancelDelayMs) hash ^= CancelDelayMs.GetHashCode();
            if (activationCancelTime_ != null) hash ^= ActivationCancelTime.GetHashCode();
            if (HasActivationCancelDelayMs) hash ^= ActivationCancelDelayMs.GetHashCode();
            if (HasMode) hash ^= Mode.GetHashCode();
            if (price_ != null) hash ^= Price.GetHashCode();
            if (HasVolume) hash ^= Volume.GetHashCode();
            if (HasBidOffer) hash ^= BidOffer.GetHashCode();
            if (HasImplied) hash ^= Implied.GetHashCode();
            if (HasQueueSubmit) hash ^= QueueSubmit.GetHashCode();
            if (_unknownFields != null) {
                hash ^= _unknownFields.GetHashCode();
            }
            return hash;
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public override string ToString() {
            // Produces the diagnostic JSON form of the message, which the DebuggerDisplay
            // attribute also shows.
            return pb::JsonFormatter.ToDiagnosticString(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public void WriteTo(pb::CodedOutputStream output) {
            // WriteRawMessage hands the work to InternalWriteTo below through the IBufferMessage
            // interface.
            output.WriteRawMessage(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        void pb::IBufferMessage.InternalWriteTo(ref pb::WriteContext output) {
            if (submitTime_ != null) {
                // 10 = (1 << 3) | 2, meaning field 1 with the length-delimited wire type. The
                // Timestamp is written as a length prefix followed by its bytes.
                output.WriteRawTag(10);
                output.WriteMessage(SubmitTime);
            }
            if (HasSubmitDelayMs) {
                // 16 = (2 << 3) | 0, meaning field 2 with the varint wire type.
                output.WriteRawTag(16);
                output.WriteInt64(SubmitDelayMs);
            }
            if (cancelTime_ != null) {
                // 26 = (3 << 3) | 2: field 3, length-delimited.
                output.WriteRawTag(26);
                output.WriteMessage(CancelTime);
            }
            if (HasCancelDelayMs) {
                // 32 = (4 << 3) | 0: field 4, varint.
                output.WriteRawTag(32);
                output.WriteInt64(CancelDelayMs);
            }
            if (activationCancelTime_ != null) {
                // 42 = (5 << 3) | 2: field 5, length-delimited.
                output.WriteRawTag(42);
                output.WriteMessage(ActivationCancelTime);
            }
            if (HasActivationCancelDelayMs) {
                // 48 = (6 << 3) | 0: field 6, varint.
                output.WriteRawTag(48);
                output.WriteInt64(ActivationCancelDelayMs);
            }
            if (HasMode) {
                // 56 = (7 << 3) | 0. The enum is written as a varint of its integer value.
                output.WriteRawTag(56);
                output.WriteEnum((int) Mode);
            }
            if (price_ != null) {
                // 66 = (8 << 3) | 2: field 8, the Price message, length-delimited.
                output.WriteRawTag(66);
                output.WriteMessage(Price);
            }
            if (HasVolume) {
                // 72 = (9 << 3) | 0. A negative Int32 is sign-extended and takes ten varint bytes.
                output.WriteRawTag(72);
                output.WriteInt32(Volume);
            }
            if (HasBidOffer) {
                // 80 = (10 << 3) | 0: field 10, the BidOffer enum, as a varint.
                output.WriteRawTag(80);
                output.WriteEnum((int) BidOffer);
            }
            if (HasImplied) {
                // 88 = (11 << 3) | 0. The bool goes out as a single varint byte, 0 or 1.
                output.WriteRawTag(88);
                output.WriteBool(Implied);
            }
            if (HasQueueSubmit) {
                // 96 = (12 << 3) | 0: field 12, a single-byte bool.
                output.WriteRawTag(96);
                output.WriteBool(QueueSubmit);
            }
            if (_unknownFields != null) {
                // Unrecognised fields are appended after the known ones, which are written in
                // ascending field-number order.
                _unknownFields.WriteTo(ref output);
            }
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public int CalculateSize() {
            // This must cover exactly the fields that InternalWriteTo writes, under the same
            // presence tests. An enclosing message takes this object's length prefix from this
            // value.
            int size = 0;
            if (submitTime_ != null) {
                // The leading 1 is the tag byte: field numbers 1 to 12 give tags below 128, which
                // fit in one varint byte. ComputeMessageSize already includes the nested length
                // prefix.
                size += 1 + pb::CodedOutputStream.ComputeMessageSize(SubmitTime);
            }
            if (HasSubmitDelayMs) {
                // For example, SubmitDelayMs = 300 takes a two-byte varint, so this adds 1 + 2 =
                // 3.
                size += 1 + pb::CodedOutputStream.ComputeInt64Size(SubmitDelayMs);
            }
            if (cancelTime_ != null) {
                size += 1 + pb::CodedOutputStream.ComputeMessageSize(CancelTime);
            }
            if (HasCancelDelayMs) {
                size += 1 + pb::CodedOutputStream.ComputeInt64Size(CancelDelayMs);
            }
            if (activationCancelTime_ != null) {
                size += 1 + pb::CodedOutputStream.ComputeMessageSize(ActivationCancelTime);
            }
            if (HasActivationCancelDelayMs) {
                size += 1 + pb::CodedOutputStream.ComputeInt64Size(ActivationCancelDelayMs);
            }
            if (HasMode) {
                size += 1 + pb::CodedOutputStream.ComputeEnumSize((int) Mode);
            }
            if (price_ != null) {
                size += 1 + pb::CodedOutputStream.ComputeMessageSize(Price);
            }
            if (HasVolume) {
                // A negative Volume counts as ten bytes here, matching the sign-extended varint
                // that WriteInt32 emits.
                size += 1 + pb::CodedOutputStream.ComputeInt32Size(Volume);
            }
            if (HasBidOffer) {
                size += 1 + pb::CodedOutputStream.ComputeEnumSize((int) BidOffer);
            }
            if (HasImplied) {
                // One tag byte plus one value byte, since a bool always encodes as 0 or 1.
                size += 1 + 1;
            }
            if (HasQueueSubmit) {
                size += 1 + 1;
            }
            if (_unknownFields != null) {
                size += _unknownFields.CalculateSize();
            }
            return size;
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public void MergeFrom(OrderActivation other) {
            // Merging from null leaves this instance unchanged.
            if (other == null) {
                return;
            }
            // A nested message is merged field by field into this side's instance, not replaced. A
            // fresh Timestamp is created first when this side has none, so the two messages never
            // share an object.
            if (other.submitTime_ != null) {
                if (submitTime_ == null) {
                    SubmitTime = new global::Google.Protobuf.WellKnownTypes.Timestamp();
                }
                SubmitTime.MergeFrom(other.SubmitTime);
            }
            // A scalar is copied only when the other message has it set. For example, if
            // this.Volume is 5 and other.Volume is unset, the result stays 5; if other.Volume was
            // set to 0, it becomes 0 with bit 16 set.
            if (other.HasSubmitDelayMs) {
                SubmitDelayMs = other.SubmitDelayMs;
            }
            if (other.cancelTime_ != null) {
                if (cancelTime_ == null) {
                    CancelTime = new global::Google.Protobuf.WellKnownTypes.Timestamp();
                }
                CancelTime.MergeFrom(other.CancelTime);
            }
            if (other.HasCancelDelayMs) {
                CancelDelayMs = other.CancelDelayMs;
            }
            if (other.activationCancelTime_ != null) {
                if (activationCancelTime_ == null) {
                    ActivationCancelTime = new global::Google.Protobuf.WellKnownTypes.Timestamp();
                }
                ActivationCancelTime.MergeFrom(other.ActivationCancelTime);
            }
            if (other.HasActivationCancelDelayMs) {
                ActivationCancelDelayMs = other.ActivationCancelDelayMs;
            }
            if (other.HasMode) {
                Mode = other.Mode;
            }
            if (other.price_ != null) {
                if (price_ == null) {
                    Price = new global::T4Proto.V1.Common.Price();
                }
                Price.MergeFrom(other.Price);
            }
            if (other.HasVolume) {
                Volume = other.Volume;
            }
            if (other.HasBidOffer) {
                BidOffer = other.BidOffer;
            }
            if (other.HasImplied) {
                Implied = other.Implied;
            }
            if (other.HasQueueSubmit) {
                QueueSubmit = other.QueueSubmit;
            }
            // The other message's unknown fields are added to any already held here.
            _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public void MergeFrom(pb::CodedInputStream input) {
            input.ReadRawMessage(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        void pb::IBufferMessage.InternalMergeFrom(ref pb::ParseContext input) {
            uint tag;
            // ReadTag returns 0 at the end of the input or of the current length limit, which ends
            // the loop normally.
            while ((tag = input.ReadTag()) != 0) {
            // The low three bits of a tag hold the wire type, and 4 marks the end of a group.
            if ((tag & 7) == 4) {
              // Abort on any end group tag.
              return;
            }
            switch(tag) {
                    default:
                        // This also catches a known field number arriving with an unexpected wire
                        // type. For example, tag 18 is field 2 as length-delimited and is kept as
                        // an unknown field.
                        _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, ref input);
                        break;
                    case 10: {
                        // If field 1 appears more than once, each occurrence merges into the same
                        // Timestamp, and later values overwrite earlier ones.
                        if (submitTime_ == null) {
                            SubmitTime = new global::Google.Protobuf.WellKnownTypes.Timestamp();
                        }
                        input.ReadMessage(SubmitTime);
                        break;
                    }
                    case 16: {
                        // The setter marks bit 1, and a later occurrence of tag 16 overwrites an
                        // earlier one.
                        SubmitDelayMs = input.ReadInt64();
                        break;
                    }
                    case 26: {
                        if (cancelTime_ == null) {
                            CancelTime = new global::Google.Protobuf.WellKnownTypes.Timestamp();
                        }
                        input.ReadMessage(CancelTime);
                        break;
                    }
                    case 32: {
                        CancelDelayMs = input.ReadInt64();
                        break;
                    }
                    case 42: {
                        if (activationCancelTime_ == null) {
                            ActivationCancelTime = new global::Google.Protobuf.WellKnownTypes.Timestamp();
                        }
                        input.ReadMessage(ActivationCancelTime);
                        break;
                    }
                    case 48: {
                        ActivationCancelDelayMs = input.ReadInt64();
                        break;
                    }
                    case 56: {
                        // The cast keeps numeric values that MarketMode does not name instead of
                        // rejecting them.
                        Mode = (global::T4Proto.V1.Common.MarketMode) input.ReadEnum();
                        break;
                    }
                    case 66: {
                        // Repeated occurrences of Price merge into one instance, just as with the
                        // Timestamp fields.
                        if (price_ == null) {
                            Price = new global::T4Proto.V1.Common.Price();
                        }
                        input.ReadMessage(Price);
                        break;
                    }
                    case 72: {
                        // Read as a varint, so a ten-byte sign-extended encoding comes back as the
                        // original negative value.
                        Volume = input.ReadInt32();
                        break;
                    }
                    case 80: {
                        BidOffer = (global::T4Proto.V1.Common.BidOffer) input.ReadEnum();
                        break;
                    }
                    case 88: {
                        // Any non-zero varint reads as true.
                        Implied = input.ReadBool();
                        break;
                    }
                    case 96: {
                        QueueSubmit = input.ReadBool();
                        break;
                    }
                }
            }
        }
    }

}

#endregion Designer generated code

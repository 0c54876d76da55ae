/*
 * ClientMessage carries at most one of ten client requests as a protobuf oneof, so any request can
 * travel as a single message type: heartbeat, login, token request, the two market subscriptions,
 * account subscription, order submit, revise, pull and CreateUds. The chosen request lives in two
 * shared fields. payload_ holds the object and payloadCase_ names which property owns it, and
 * every getter, setter, equality, hash, size and write path reads the two together. Writing goes
 * through WriteTo to InternalWriteTo, with CalculateSize giving the byte count. Parsing goes
 * through Parser or MergeFrom(CodedInputStream) to InternalMergeFrom, which assigns through the
 * setters so the one-member rule holds. Fields the message does not recognize are kept in
 * _unknownFields and carried through cloning, merging, equality and re-serialization.
 */
#pragma warning disable 1591, 0612, 3021, 8981
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace T4Proto.V1.Service {

  #region Messages
  /// <summary>
  /// The debugger shows ToString's JSON text here, and nq drops the surrounding quotes.
  /// </summary>
  [global::System.Diagnostics.DebuggerDisplayAttribute("{ToString(),nq}")]
  public sealed class ClientMessage : pb::IMessage<ClientMessage>
      , pb::IBufferMessage
  {
    /// <summary>
    /// Each case value equals its field's protobuf number, for example OrderSubmit = 300 matches
    /// OrderSubmitFieldNumber. None (0) means no payload is set, which is the state of a newly
    /// constructed message.
    /// </summary>
    [global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public enum PayloadOneofCase {
      None = 0,
      Heartbeat = 1,
      LoginRequest = 2,
      AuthenticationTokenRequest = 3,
      MarketDepthSubscribe = 100,
      MarketByOrderSubscribe = 101,
      AccountSubscribe = 200,
      OrderSubmit = 300,
      OrderRevise = 301,
      OrderPull = 302,
      CreateUds = 340,
    }

    /// <summary>
    /// This one parser instance is shared by all callers. Its factory hands it an empty
    /// ClientMessage, which parsing then fills through InternalMergeFrom.
    /// </summary>
    private static readonly pb::MessageParser<ClientMessage> _parser = new pb::MessageParser<ClientMessage>(() => new ClientMessage());
    /// <summary>
    /// This stays null until parsing meets an unrecognized tag or a merge brings unknown data in,
    /// so messages built in code usually carry none.
    /// </summary>
    private pb::UnknownFieldSet _unknownFields;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public static pb::MessageParser<ClientMessage> Parser { get { return _parser; } }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public static pbr::MessageDescriptor Descriptor {
      // The descriptor is the first message type listed in ServiceReflection's file descriptor, so
      // reflection and JSON formatting depend on that index staying aligned with this class.
      get { return global::T4Proto.V1.Service.ServiceReflection.Descriptor.MessageTypes[0]; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    pbr::MessageDescriptor pb::IMessage.Descriptor {
      get { return Descriptor; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public ClientMessage() {
    }

    /// <summary>
    /// This is a deep copy. Only the active payload is cloned, through that sub-message's own
    /// Clone, so later edits to the copy's payload do not reach the source. When the source's case
    /// is None the switch copies nothing and the copy also stays None.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public ClientMessage(ClientMessage other) : this() {
      switch (other.PayloadCase) {
        case PayloadOneofCase.Heartbeat:
          Heartbeat = other.Heartbeat.Clone();
          break;
        case PayloadOneofCase.LoginRequest:
          LoginRequest = other.LoginRequest.Clone();
          break;
        case PayloadOneofCase.AuthenticationTokenRequest:
          AuthenticationTokenRequest = other.AuthenticationTokenRequest.Clone();
          break;
        case PayloadOneofCase.MarketDepthSubscribe:
          MarketDepthSubscribe = other.MarketDepthSubscribe.Clone();
          break;
        case PayloadOneofCase.MarketByOrderSubscribe:
          MarketByOrderSubscribe = other.MarketByOrderSubscribe.Clone();
          break;
        case PayloadOneofCase.AccountSubscribe:
          AccountSubscribe = other.AccountSubscribe.Clone();
          break;
        case PayloadOneofCase.OrderSubmit:
          OrderSubmit = other.OrderSubmit.Clone();
          break;
        case PayloadOneofCase.OrderRevise:
          OrderRevise = other.OrderRevise.Clone();
          break;
        case PayloadOneofCase.OrderPull:
          OrderPull = other.OrderPull.Clone();
          break;
        case PayloadOneofCase.CreateUds:
          CreateUds = other.CreateUds.Clone();
          break;
      }

      // Unknown fields are cloned too, so the copy re-serializes the same unrecognized data as its
      // source.
      _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public ClientMessage Clone() {
      return new ClientMessage(this);
    }

    /// <summary>Field number for the "heartbeat" field.</summary>
    public const int HeartbeatFieldNumber = 1;
    /// <summary>
    /// The getter yields null unless this member is the active case. The setter replaces whatever
    /// member was active. Assigning null clears the whole oneof: setting Heartbeat = null while
    /// OrderSubmit is active still leaves PayloadCase at None and drops the order.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Service.Heartbeat Heartbeat {
      get { return payloadCase_ == PayloadOneofCase.Heartbeat ? (global::T4Proto.V1.Service.Heartbeat) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.Heartbeat;
      }
    }

    /// <summary>Field number for the "login_request" field.</summary>
    public const int LoginRequestFieldNumber = 2;
    /// <summary>
    /// This follows the same oneof rule as Heartbeat: assigning a login request discards any other
    /// active payload.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Auth.LoginRequest LoginRequest {
      get { return payloadCase_ == PayloadOneofCase.LoginRequest ? (global::T4Proto.V1.Auth.LoginRequest) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.LoginRequest;
      }
    }

    /// <summary>Field number for the "authentication_token_request" field.</summary>
    public const int AuthenticationTokenRequestFieldNumber = 3;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Auth.AuthenticationTokenRequest AuthenticationTokenRequest {
      get { return payloadCase_ == PayloadOneofCase.AuthenticationTokenRequest ? (global::T4Proto.V1.Auth.AuthenticationTokenRequest) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.AuthenticationTokenRequest;
      }
    }

    /// <summary>Field number for the "market_depth_subscribe" field.</summary>
    public const int MarketDepthSubscribeFieldNumber = 100;
    /// <summary>
    /// Its field number 100 needs a two-byte tag, which is why the write and size code treat it
    /// differently from fields 1 to 3.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Market.MarketDepthSubscribe MarketDepthSubscribe {
      get { return payloadCase_ == PayloadOneofCase.MarketDepthSubscribe ? (global::T4Proto.V1.Market.MarketDepthSubscribe) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.MarketDepthSubscribe;
      }
    }

    /// <summary>Field number for the "market_by_order_subscribe" field.</summary>
    public const int MarketByOrderSubscribeFieldNumber = 101;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Market.MarketByOrderSubscribe MarketByOrderSubscribe {
      get { return payloadCase_ == PayloadOneofCase.MarketByOrderSubscribe ? (global::T4Proto.V1.Market.MarketByOrderSubscribe) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.MarketByOrderSubscribe;
      }
    }

    /// <summary>Field number for the "account_subscribe" field.</summary>
    public const int AccountSubscribeFieldNumber = 200;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Account.AccountSubscribe AccountSubscribe {
      get { return payloadCase_ == PayloadOneofCase.AccountSubscribe ? (global::T4Proto.V1.Account.AccountSubscribe) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.AccountSubscribe;
      }
    }

    /// <summary>Field number for the "order_submit" field.</summary>
    public const int OrderSubmitFieldNumber = 300;
    /// <summary>
    /// Assigning an order here replaces any subscription or login request that was active, because
    /// all members share one payload_ slot.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Orderrouting.OrderSubmit OrderSubmit {
      get { return payloadCase_ == PayloadOneofCase.OrderSubmit ? (global::T4Proto.V1.Orderrouting.OrderSubmit) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.OrderSubmit;
      }
    }

    /// <summary>Field number for the "order_revise" field.</summary>
    public const int OrderReviseFieldNumber = 301;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Orderrouting.OrderRevise OrderRevise {
      get { return payloadCase_ == PayloadOneofCase.OrderRevise ? (global::T4Proto.V1.Orderrouting.OrderRevise) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.OrderRevise;
      }
    }

    /// <summary>Field number for the "order_pull" field.</summary>
    public const int OrderPullFieldNumber = 302;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Orderrouting.OrderPull OrderPull {
      get { return payloadCase_ == PayloadOneofCase.OrderPull ? (global::T4Proto.V1.Orderrouting.OrderPull) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.OrderPull;
      }
    }

    /// <summary>Field number for the "create_uds" field.</summary>
    public const int CreateUdsFieldNumber = 340;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Orderrouting.CreateUDS CreateUds {
      get { return payloadCase_ == PayloadOneofCase.CreateUds ? (global::T4Proto.V1.Orderrouting.CreateUDS) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.CreateUds;
      }
    }

    /// <summary>
    /// This is typed as object because it can hold any of the ten member types. It is only
    /// meaningful together with payloadCase_, and the setters and ClearPayload always write both
    /// fields together so a getter's cast cannot fail.
    /// </summary>
    private object payload_;
    /// <summary>Enum of possible cases for the "payload" oneof.</summary>
    private PayloadOneofCase payloadCase_ = PayloadOneofCase.None;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public PayloadOneofCase PayloadCase {
      get { return payloadCase_; }
    }

    /// <summary>
    /// This resets both the case and the stored object. Afterwards every typed getter returns null
    /// and serialization writes no payload field.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public void ClearPayload() {
      payloadCase_ = PayloadOneofCase.None;
      payload_ = null;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public override bool Equals(object other) {
      return Equals(other as ClientMessage);
    }

    /// <summary>
    /// The payloads are compared through the properties. Inactive members return null on both sides
    /// and compare equal, so in practice only the active member's own Equals decides. Unknown
    /// fields take part too: two messages with the same payload but different unrecognized data are
    /// not equal.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public bool Equals(ClientMessage other) {
      if (ReferenceEquals(other, null)) {
        return false;
      }
      if (ReferenceEquals(other, this)) {
        return true;
      }
      if (!object.Equals(Heartbeat, other.Heartbeat)) return false;
      if (!object.Equals(LoginRequest, other.LoginRequest)) return false;
      if (!object.Equals(AuthenticationTokenRequest, other.AuthenticationTokenRequest)) return false;
      if (!object.Equals(MarketDepthSubscribe, other.MarketDepthSubscribe)) return false;
      if (!object.Equals(MarketByOrderSubscribe, other.MarketByOrderSubscribe)) return false;
      if (!object.Equals(AccountSubscribe, other.AccountSubscribe)) return false;
      if (!object.Equals(OrderSubmit, other.OrderSubmit)) return false;
      if (!object.Equals(OrderRevise, other.OrderRevise)) return false;
      if (!object.Equals(OrderPull, other.OrderPull)) return false;
      if (!object.Equals(CreateUds, other.CreateUds)) return false;
      if (PayloadCase != other.PayloadCase) return false;
      return Equals(_unknownFields, other._unknownFields);
    }

    /// <summary>
    /// Only the active member contributes, so the hash agrees with Equals. An empty message hashes
    /// to 1 ^ 0 = 1.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public override int GetHashCode() {
      int hash = 1;
      if (payloadCase_ == PayloadOneofCase.Heartbeat) hash ^= Heartbeat.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.LoginRequest) hash ^= LoginRequest.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.AuthenticationTokenRequest) hash ^= AuthenticationTokenRequest.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.MarketDepthSubscribe) hash ^= MarketDepthSubscribe.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.MarketByOrderSubscribe) hash ^= MarketByOrderSubscribe.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.AccountSubscribe) hash ^= AccountSubscribe.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.OrderSubmit) hash ^= OrderSubmit.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.OrderRevise) hash ^= OrderRevise.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.OrderPull) hash ^= OrderPull.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.CreateUds) hash ^= CreateUds.GetHashCode();
      // The case number is mixed in as well. For a Heartbeat payload with hash h, the result is 1
      // ^ h ^ 1 = h, because the starting 1 and the case value 1 cancel.
      hash ^= (int) payloadCase_;
      if (_unknownFields != null) {
        hash ^= _unknownFields.GetHashCode();
      }
      return hash;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public override string ToString() {
      return pb::JsonFormatter.ToDiagnosticString(this);
    }

    /// <summary>
    /// WriteRawMessage sends serialization into InternalWriteTo below through the IBufferMessage
    /// path, so the field layout is defined in one place.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public void WriteTo(pb::CodedOutputStream output) {
      output.WriteRawMessage(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    void pb::IBufferMessage.InternalWriteTo(ref pb::WriteContext output) {
      // Each tag is the field number shifted left three bits, ORed with wire type 2 for a
      // length-delimited message. For field 1 that is (1 << 3) | 2 = 10, a single varint byte.
      // WriteMessage then writes the length prefix and the sub-message body.
      if (payloadCase_ == PayloadOneofCase.Heartbeat) {
        output.WriteRawTag(10);
        output.WriteMessage(Heartbeat);
      }
      if (payloadCase_ == PayloadOneofCase.LoginRequest) {
        output.WriteRawTag(18);
        output.WriteMessage(LoginRequest);
      }
      if (payloadCase_ == PayloadOneofCase.AuthenticationTokenRequest) {
        output.WriteRawTag(26);
        output.WriteMessage(AuthenticationTokenRequest);
      }
      if (payloadCase_ == PayloadOneofCase.MarketDepthSubscribe) {
        // Field 100 gives tag 802, which does not fit in one varint byte. 802 & 127 = 34, plus the
        // continuation bit, is 162, and 802 >> 7 = 6, giving the bytes 162, 6.
        output.WriteRawTag(162, 6);
        output.WriteMessage(MarketDepthSubscribe);
      }
      if (payloadCase_ == PayloadOneofCase.MarketByOrderSubscribe) {
        output.WriteRawTag(170, 6);
        output.WriteMessage(MarketByOrderSubscribe);
      }
      if (payloadCase_ == PayloadOneofCase.AccountSubscribe) {
        output.WriteRawTag(194, 12);
        output.WriteMessage(AccountSubscribe);
      }
      if (payloadCase_ == PayloadOneofCase.OrderSubmit) {
        output.WriteRawTag(226, 18);
        output.WriteMessage(OrderSubmit);
      }
      if (payloadCase_ == PayloadOneofCase.OrderRevise) {
        output.WriteRawTag(234, 18);
        output.WriteMessage(OrderRevise);
      }
      if (payloadCase_ == PayloadOneofCase.OrderPull) {
        output.WriteRawTag(242, 18);
        output.WriteMessage(OrderPull);
      }
      if (payloadCase_ == PayloadOneofCase.CreateUds) {
        // Field 340 gives tag 2722. 2722 & 127 = 34 becomes 162 with the continuation bit, and
        // 2722 >> 7 = 21. It shares its first byte with MarketDepthSubscribe, and only the second
        // byte tells the two apart.
        output.WriteRawTag(162, 21);
        output.WriteMessage(CreateUds);
      }
      // Unknown fields are written after the payload, so a message parsed from newer data re-emits
      // the fields this class does not know.
      if (_unknownFields != null) {
        _unknownFields.WriteTo(ref output);
      }
    }

    /// <summary>
    /// The result must match exactly what InternalWriteTo emits, since callers use it to size
    /// buffers and length prefixes. A message with no payload and no unknown fields has size 0.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int CalculateSize() {
      int size = 0;
      if (payloadCase_ == PayloadOneofCase.Heartbeat) {
        // The 1 counts the tag byte for fields 1 to 15, whose tags stay below 128.
        // ComputeMessageSize adds the varint length prefix to the sub-message's own size.
        size += 1 + pb::CodedOutputStream.ComputeMessageSize(Heartbeat);
      }
      if (payloadCase_ == PayloadOneofCase.LoginRequest) {
        size += 1 + pb::CodedOutputStream.ComputeMessageSize(LoginRequest);
      }
      if (payloadCase_ == PayloadOneofCase.AuthenticationTokenRequest) {
        size += 1 + pb::CodedOutputStream.ComputeMessageSize(AuthenticationTokenRequest);
      }
      if (payloadCase_ == PayloadOneofCase.MarketDepthSubscribe) {
        // Fields 100 to 340 have tags from 802 to 2722. These are at least 128 and below 16384, so
        // each tag takes exactly two varint bytes.
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(MarketDepthSubscribe);
      }
      if (payloadCase_ == PayloadOneofCase.MarketByOrderSubscribe) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(MarketByOrderSubscribe);
      }
      if (payloadCase_ == PayloadOneofCase.AccountSubscribe) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(AccountSubscribe);
      }
      if (payloadCase_ == PayloadOneofCase.OrderSubmit) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(OrderSubmit);
      }
      if (payloadCase_ == PayloadOneofCase.OrderRevise) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(OrderRevise);
      }
      if (payloadCase_ == PayloadOneofCase.OrderPull) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(OrderPull);
      }
      if (payloadCase_ == PayloadOneofCase.CreateUds) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(CreateUds);
      }
      if (_unknownFields != null) {
        size += _unknownFields.CalculateSize();
      }
      return size;
    }

    /// <summary>
    /// A null source is ignored. When the source has no payload, only unknown fields are merged and
    /// the current payload is kept.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public void MergeFrom(ClientMessage other) {
      if (other == null) {
        return;
      }
      switch (other.PayloadCase) {
        case PayloadOneofCase.Heartbeat:
          // If this message holds a different case, the getter returns null. A fresh instance is
          // then assigned, which discards the old payload and switches the case before the
          // source's fields are merged in. The same pattern repeats for every member below.
          if (Heartbeat == null) {
            Heartbeat = new global::T4Proto.V1.Service.Heartbeat();
          }
          Heartbeat.MergeFrom(other.Heartbeat);
          break;
        case PayloadOneofCase.LoginRequest:
          if (LoginRequest == null) {
            LoginRequest = new global::T4Proto.V1.Auth.LoginRequest();
          }
          LoginRequest.MergeFrom(other.LoginRequest);
          break;
        case PayloadOneofCase.AuthenticationTokenRequest:
          if (AuthenticationTokenRequest == null) {
            AuthenticationTokenRequest = new global::T4Proto.V1.Auth.AuthenticationTokenRequest();
          }
          AuthenticationTokenRequest.MergeFrom(other.AuthenticationTokenRequest);
          break;
        case PayloadOneofCase.MarketDepthSubscribe:
          if (MarketDepthSubscribe == null) {
            MarketDepthSubscribe = new global::T4Proto.V1.Market.MarketDepthSubscribe();
          }
          MarketDepthSubscribe.MergeFrom(other.MarketDepthSubscribe);
          break;
        case PayloadOneofCase.MarketByOrderSubscribe:
          if (MarketByOrderSubscribe == null) {
            MarketByOrderSubscribe = new global::T4Proto.V1.Market.MarketByOrderSubscribe();
          }
          MarketByOrderSubscribe.MergeFrom(other.MarketByOrderSubscribe);
          break;
        case PayloadOneofCase.AccountSubscribe:
          if (AccountSubscribe == null) {
            AccountSubscribe = new global::T4Proto.V1.Account.AccountSubscribe();
          }
          AccountSubscribe.MergeFrom(other.AccountSubscribe);
          break;
        case PayloadOneofCase.OrderSubmit:
          if (OrderSubmit == null) {
            OrderSubmit = new global::T4Proto.V1.Orderrouting.OrderSubmit();
          }
          OrderSubmit.MergeFrom(other.OrderSubmit);
          break;
        case PayloadOneofCase.OrderRevise:
          if (OrderRevise == null) {
            OrderRevise = new global::T4Proto.V1.Orderrouting.OrderRevise();
          }
          OrderRevise.MergeFrom(other.OrderRevise);
          break;
        case PayloadOneofCase.OrderPull:
          if (OrderPull == null) {
            OrderPull = new global::T4Proto.V1.Orderrouting.OrderPull();
          }
          OrderPull.MergeFrom(other.OrderPull);
          break;
        case PayloadOneofCase.CreateUds:
          if (CreateUds == null) {
            CreateUds = new global::T4Proto.V1.Orderrouting.CreateUDS();
          }
          CreateUds.MergeFrom(other.CreateUds);
          break;
      }

      // Unknown fields from both messages are combined rather than replaced, so neither side's
      // unrecognized data is lost.
      _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public void MergeFrom(pb::CodedInputStream input) {
      // ReadRawMessage feeds the stream into InternalMergeFrom, so fields already set here are
      // merged with the incoming data rather than cleared first.
      input.ReadRawMessage(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGenerated, global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    void pb::IBufferMessage.InternalMergeFrom(ref pb::ParseContext input) {
      uint tag;
      // ReadTag returns 0 at the end of the input, which ends the loop. Fields then accumulate in
      // the order they appear on the wire.
      while ((tag = input.ReadTag()) != 0) {
      // Wire type 4 marks the end of a group, and reaching it means this message's data is
      // finished within an enclosing group.
      if ((tag & 7) == 4) {
        // Abort on any end group tag.
        return;
      }
      switch(tag) {
          default:
            // Any tag not listed is stored with its data instead of rejected. This includes a
            // known field number sent with an unexpected wire type, because the cases match the
            // full tag and not just the field number.
            _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, ref input);
            break;
          // The incoming bytes are read into a fresh sub-message. When the same member is already
          // active, its current contents are merged in first, so two occurrences of field 1
          // combine as protobuf requires. When a different member was active, the assignment
          // replaces it, so the last oneof field on the wire wins.
          case 10: {
            T4Proto.V1.Service.Heartbeat subBuilder = new T4Proto.V1.Service.Heartbeat();
            if (payloadCase_ == PayloadOneofCase.Heartbeat) {
              subBuilder.MergeFrom(Heartbeat);
            }
            input.ReadMessage(subBuilder);
            // Assigning through the property rather than payload_ sets payloadCase_ to Heartbeat
            // in the same step.
            Heartbeat = subBuilder;
            break;
          }
          case 18: {
            T4Proto.V1.Auth.LoginRequest subBuilder = new T4Proto.V1.Auth.LoginRequest();
            if (payloadCase_ == PayloadOneofCase.LoginRequest) {
              subBuilder.MergeFrom(LoginRequest);
            }
            input.ReadMessage(subBuilder);
            LoginRequest = subBuilder;
            break;
          }
          case 26: {
            T4Proto.V1.Auth.AuthenticationTokenRequest subBuilder = new T4Proto.V1.Auth.AuthenticationTokenRequest();
            if (payloadCase_ == PayloadOneofCase.AuthenticationTokenRequest) {
              subBuilder.MergeFrom(AuthenticationTokenRequest);
            }
            input.ReadMessage(subBuilder);
            AuthenticationTokenRequest = subBuilder;
            break;
          }
          // 802 is 100 × 8 + 2, field 100 with the length-delimited wire type. It matches the two
          // bytes 162, 6 that InternalWriteTo emits.
          case 802: {
            T4Proto.V1.Market.MarketDepthSubscribe subBuilder = new T4Proto.V1.Market.MarketDepthSubscribe();
            if (payloadCase_ == PayloadOneofCase.MarketDepthSubscribe) {
              subBuilder.MergeFrom(MarketDepthSubscribe);
            }
            input.ReadMessage(subBuilder);
            MarketDepthSubscribe = subBuilder;
            break;
          }
          case 810: {
            T4Proto.V1.Market.MarketByOrderSubscribe subBuilder = new T4Proto.V1.Market.MarketByOrderSubscribe();
            if (payloadCase_ == PayloadOneofCase.MarketByOrderSubscribe) {
              subBuilder.MergeFrom(MarketByOrderSubscribe);
            }
            input.ReadMessage(subBuilder);
            MarketByOrderSubscribe = subBuilder;
            break;
          }
          // 1602 is 200 × 8 + 2, the account subscription field.
          case 1602: {
            T4Proto.V1.Account.AccountSubscribe subBuilder = new T4Proto.V1.Account.AccountSubscribe();
            if (payloadCase_ == PayloadOneofCase.AccountSubscribe) {
              subBuilder.MergeFrom(AccountSubscribe);
            }
            input.ReadMessage(subBuilder);
            AccountSubscribe = subBuilder;
            break;
          }
          // Tags 2402, 2410 and 2418 are fields 300, 301 and 302 with wire type 2. Each differs
          // from the next by 8.
          case 2402: {
            T4Proto.V1.Orderrouting.OrderSubmit subBuilder = new T4Proto.V1.Orderrouting.OrderSubmit();
            if (payloadCase_ == PayloadOneofCase.OrderSubmit) {
              subBuilder.MergeFrom(OrderSubmit);
            }
            input.ReadMessage(subBuilder);
            OrderSubmit = subBuilder;
            break;
          }
          case 2410: {
            T4Proto.V1.Orderrouting.OrderRevise subBuilder = new T4Proto.V1.Orderrouting.OrderRevise();
            if (payloadCase_ == PayloadOneofCase.OrderRevise) {
              subBuilder.MergeFrom(OrderRevise);
            }
            input.ReadMessage(subBuilder);
            OrderRevise = subBuilder;
            break;
          }
          case 2418: {
            T4Proto.V1.Orderrouting.OrderPull subBuilder = new T4Proto.V1.Orderrouting.OrderPull();
            if (payloadCase_ == PayloadOneofCase.OrderPull) {
              subBuilder.MergeFrom(OrderPull);
            }
            input.ReadMessage(subBuilder);
            OrderPull = subBuilder;
            break;
          }
          // 2722 is 340 × 8 + 2. This is the highest tag this message reads.
          case 2722: {
            T4Proto.V1.Orderrouting.CreateUDS subBuilder = new T4Proto.V1.Orderrouting.CreateUDS();
            if (payloadCase_ == PayloadOneofCase.CreateUds) {
              subBuilder.MergeFrom(CreateUds);
            }
            input.ReadMessage(subBuilder);
            CreateUds = subBuilder;
            break;
          }
        }
      }
    }

  }

  #endregion

}

#endregion Designer generated code

#pragma warning disable 1591, 0612, 3021, 8981
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace T4Proto.V1.Account {

    [global::System.Diagnostics.DebuggerDisplayAttribute("{ToString(),nq}")]
    public sealed class AccountPositionProfit : pb::IMessage<AccountPositionProfit>
        , pb::IBufferMessage
    #if !GOOGLE_PROTOBUF_REFSTRUCT_COMPATIBILITY_MODE
        , pb::IMessage
    #endif
        , global::System.IEquatable<AccountPositionProfit>
    #if !GOOGLE_PROTOBUF_REFSTRUCT_COMPATIBILITY_MODE
        , pb::IDeepCloneable<AccountPositionProfit>
    #endif
      {
      private static readonly pb::MessageParser<AccountPositionProfit> _parser = new pb::MessageParser<AccountPositionProfit>(() => new AccountPositionProfit());
      private pb::UnknownFieldSet _unknownFields;
      private int _hasBits0;

      /// <summary>Field number for the "account_id" field.</summary>
      public const int AccountIdFieldNumber = 1;
      private string accountId_ = "";

      /// <summary>Field number for the "exchange_id" field.</summary>
      public const int ExchangeIdFieldNumber = 2;
      private string exchangeId_ = "";

      /// <summary>Field number for the "contract_id" field.</summary>
      public const int ContractIdFieldNumber = 3;
      private string contractId_ = "";

      /// <summary>Field number for the "market_id" field.</summary>
      public const int MarketIdFieldNumber = 4;
      private string marketId_ = "";

      /// <summary>Field number for the "delayed" field.</summary>
      public const int DelayedFieldNumber = 5;
      private bool delayed_;

      /// <summary>Field number for the "update_time" field.</summary>
      public const int UpdateTimeFieldNumber = 6;
      private global::Google.Protobuf.WellKnownTypes.Timestamp updateTime_;

      /// <summary>Field number for the "is_options" field.</summary>
      public const int IsOptionsFieldNumber = 7;
      private bool isOptions_;

      /// <summary>Field number for the "has_data" field.</summary>
      public const int HasDataFieldNumber = 8;
      private bool hasData_;

      /// <summary>Field number for the "is_implied" field.</summary>
      public const int IsImpliedFieldNumber = 9;
      private bool isImplied_;

      /// <summary>Field number for the "net" field.</summary>
      public const int NetFieldNumber = 10;
      private static readonly double NetDefaultValue = 0D;

      private double net_;

      /// <summary>Field number for the "upl" field.</summary>
      public const int UplFieldNumber = 11;
      private static readonly double UplDefaultValue = 0D;

      private double upl_;

      /// <summary>Field number for the "upl_trade" field.</summary>
      public const int UplTradeFieldNumber = 12;
      private static readonly double UplTradeDefaultValue = 0D;

      private double uplTrade_;

      /// <summary>Field number for the "rpl" field.</summary>
      public const int RplFieldNumber = 13;
      private static readonly double RplDefaultValue = 0D;

      private double rpl_;

      /// <summary>Field number for the "upl_usd" field.</summary>
      public const int UplUsdFieldNumber = 14;
      private static readonly double UplUsdDefaultValue = 0D;

      private double uplUsd_;

      /// <summary>Field number for the "upl_trade_usd" field.</summary>
      public const int UplTradeUsdFieldNumber = 15;
      private static readonly double UplTradeUsdDefaultValue = 0D;

      private double uplTradeUsd_;

      /// <summary>Field number for the "rpl_usd" field.</summary>
      public const int RplUsdFieldNumber = 16;
      private static readonly double RplUsdDefaultValue = 0D;

      private double rplUsd_;

      /// <summary>Field number for the "day_net" field.</summary>
      public const int DayNetFieldNumber = 17;
      private static readonly double DayNetDefaultValue = 0D;

      private double dayNet_;

      /// <summary>Field number for the "day_rpl" field.</summary>
      public const int DayRplFieldNumber = 18;
      private static readonly double DayRplDefaultValue = 0D;

      private double dayRpl_;

      /// <summary>Field number for the "day_rpl_usd" field.</summary>
      public const int DayRplUsdFieldNumber = 19;
      private static readonly double DayRplUsdDefaultValue = 0D;

      private double dayRplUsd_;

      /// <summary>Field number for the "day_upl" field.</summary>
      public const int DayUplFieldNumber = 20;
      private static readonly double DayUplDefaultValue = 0D;

      private double dayUpl_;

      /// <summary>Field number for the "day_upl_trade" field.</summary>
      public const int DayUplTradeFieldNumber = 21;
      private static readonly double DayUplTradeDefaultValue = 0D;

      private double dayUplTrade_;

      /// <summary>Field number for the "day_upl_usd" field.</summary>
      public const int DayUplUsdFieldNumber = 22;
      private static readonly double DayUplUsdDefaultValue = 0D;

      private double dayUplUsd_;

      /// <summary>Field number for the "day_upl_trade_usd" field.</summary>
      public const int DayUplTradeUsdFieldNumber = 23;
      private static readonly double DayUplTradeUsdDefaultValue = 0D;

      private double dayUplTradeUsd_;

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public static pb::MessageParser<AccountPositionProfit> Parser { get { return _parser; } }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public static pbr::MessageDescriptor Descriptor {
        get { return global::T4Proto.V1.Account.AccountReflection.Descriptor.MessageTypes[9]; }
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      pbr::MessageDescriptor pb::IMessage.Descriptor {
        get { return Descriptor; }
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public AccountPositionProfit() {
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public AccountPositionProfit(AccountPositionProfit other) : this() {
        _hasBits0 = other._hasBits0;
        accountId_ = other.accountId_;
        exchangeId_ = other.exchangeId_;
        contractId_ = other.contractId_;
        marketId_ = other.marketId_;
        delayed_ = other.delayed_;
        updateTime_ = other.updateTime_ != null ? other.updateTime_.Clone() : null;
        isOptions_ = other.isOptions_;
        hasData_ = other.hasData_;
        isImplied_ = other.isImplied_;
        net_ = other.net_;
        upl_ = other.upl_;
        uplTrade_ = other.uplTrade_;
        rpl_ = other.rpl_;
        uplUsd_ = other.uplUsd_;
        uplTradeUsd_ = other.uplTradeUsd_;
        rplUsd_ = other.rplUsd_;
        dayNet_ = other.dayNet_;
        dayRpl_ = other.dayRpl_;
        dayRplUsd_ = other.dayRplUsd_;
        dayUpl_ = other.dayUpl_;
        dayUplTrade_ = other.dayUplTrade_;
        dayUplUsd_ = other.dayUplUsd_;
        dayUplTradeUsd_ = other.dayUplTradeUsd_;
        _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public AccountPositionProfit Clone() {
        return new AccountPositionProfit(this);
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public string AccountId {
        get { return accountId_; }
        set {
          accountId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
        }
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public string ExchangeId {
        get { return exchangeId_; }
        set {
          exchangeId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
        }
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public string ContractId {
        get { return contractId_; }
        set {
          contractId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
        }
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public string MarketId {
        get { return marketId_; }
        set {
          marketId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
        }
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public bool Delayed {
        get { return delayed_; }
        set {
          delayed_ = value;
        }
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public global::Google.Protobuf.WellKnownTypes.Timestamp UpdateTime {
        get { return updateTime_; }
        set {
          updateTime_ = value;
        }
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public bool IsOptions {
        get { return isOptions_; }
        set {
          isOptions_ = value;
        }
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public bool HasData {
        get { return hasData_; }
        set {
          hasData_ = value;
        }
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public bool IsImplied {
        get { return isImplied_; }
        set {
          isImplied_ = value;
        }
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public double Net {
        get { if ((_hasBits0 & 1) != 0) { return net_; } else { return NetDefaultValue; } }
        set {
          _hasBits0 |= 1;
          net_ = value;
        }
      }
      /// <summary>Gets whether the "net" field is set</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public bool HasNet {
        get { return (_hasBits0 & 1) != 0; }
      }
      /// <summary>Clears the value of the "net" field</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public void ClearNet() {
        _hasBits0 &= ~1;
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public double Upl {
        get { if ((_hasBits0 & 2) != 0) { return upl_; } else { return UplDefaultValue; } }
        set {
          _hasBits0 |= 2;
          upl_ = value;
        }
      }
      /// <summary>Gets whether the "upl" field is set</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public bool HasUpl {
        get { return (_hasBits0 & 2) != 0; }
      }
      /// <summary>Clears the value of the "upl" field</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public void ClearUpl() {
        _hasBits0 &= ~2;
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public double UplTrade {
        get { if ((_hasBits0 & 4) != 0) { return uplTrade_; } else { return UplTradeDefaultValue; } }
        set {
          _hasBits0 |= 4;
          uplTrade_ = value;
        }
      }
      /// <summary>Gets whether the "upl_trade" field is set</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public bool HasUplTrade {
        get { return (_hasBits0 & 4) != 0; }
      }
      /// <summary>Clears the value of the "upl_trade" field</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public void ClearUplTrade() {
        _hasBits0 &= ~4;
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public double Rpl {
        get { if ((_hasBits0 & 8) != 0) { return rpl_; } else { return RplDefaultValue; } }
        set {
          _hasBits0 |= 8;
          rpl_ = value;
        }
      }
      /// <summary>Gets whether the "rpl" field is set</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public bool HasRpl {
        get { return (_hasBits0 & 8) != 0; }
      }
      /// <summary>Clears the value of the "rpl" field</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public void ClearRpl() {
        _hasBits0 &= ~8;
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public double UplUsd {
        get { if ((_hasBits0 & 16) != 0) { return uplUsd_; } else { return UplUsdDefaultValue; } }
        set {
          _hasBits0 |= 16;
          uplUsd_ = value;
        }
      }
      /// <summary>Gets whether the "upl_usd" field is set</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public bool HasUplUsd {
        get { return (_hasBits0 & 16) != 0; }
      }
      /// <summary>Clears the value of the "upl_usd" field</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public void ClearUplUsd() {
        _hasBits0 &= ~16;
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public double UplTradeUsd {
        get { if ((_hasBits0 & 32) != 0) { return uplTradeUsd_; } else { return UplTradeUsdDefaultValue; } }
        set {
          _hasBits0 |= 32;
          uplTradeUsd_ = value;
        }
      }
      /// <summary>Gets whether the "upl_trade_usd" field is set</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public bool HasUplTradeUsd {
        get { return (_hasBits0 & 32) != 0; }
      }
      /// <summary>Clears the value of the "upl_trade_usd" field</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public void ClearUplTradeUsd() {
        _hasBits0 &= ~32;
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public double RplUsd {
        get { if ((_hasBits0 & 64) != 0) { return rplUsd_; } else { return RplUsdDefaultValue; } }
        set {
          _hasBits0 |= 64;
          rplUsd_ = value;
        }
      }
      /// <summary>Gets whether the "rpl_usd" field is set</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public bool HasRplUsd {
        get { return (_hasBits0 & 64) != 0; }
      }
      /// <summary>Clears the value of the "rpl_usd" field</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public void ClearRplUsd() {
        _hasBits0 &= ~64;
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public double DayNet {
        get { if ((_hasBits0 & 128) != 0) { return dayNet_; } else { return DayNetDefaultValue; } }
        set {
          _hasBits0 |= 128;
          dayNet_ = value;
        }
      }
      /// <summary>Gets whether the "day_net" field is set</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public bool HasDayNet {
        get { return (_hasBits0 & 128) != 0; }
      }
      /// <summary>Clears the value of the "day_net" field</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public void ClearDayNet() {
        _hasBits0 &= ~128;
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public double DayRpl {
        get { if ((_hasBits0 & 256) != 0) { return dayRpl_; } else { return DayRplDefaultValue; } }
        set {
          _hasBits0 |= 256;
          dayRpl_ = value;
        }
      }
      /// <summary>Gets whether the "day_rpl" field is set</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public bool HasDayRpl {
        get { return (_hasBits0 & 256) != 0; }
      }
      /// <summary>Clears the value of the "day_rpl" field</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public void ClearDayRpl() {
        _hasBits0 &= ~256;
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public double DayRplUsd {
        get { if ((_hasBits0 & 512) != 0) { return dayRplUsd_; } else { return DayRplUsdDefaultValue; } }
        set {
          _hasBits0 |= 512;
          dayRplUsd_ = value;
        }
      }
      /// <summary>Gets whether the "day_rpl_usd" field is set</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public bool HasDayRplUsd {
        get { return (_hasBits0 & 512) != 0; }
      }
      /// <summary>Clears the value of the "day_rpl_usd" field</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public void ClearDayRplUsd() {
        _hasBits0 &= ~512;
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public double DayUpl {
        get { if ((_hasBits0 & 1024) != 0) { return dayUpl_; } else { return DayUplDefaultValue; } }
        set {
          _hasBits0 |= 1024;
          dayUpl_ = value;
        }
      }
      /// <summary>Gets whether the "day_upl" field is set</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public bool HasDayUpl {
        get { return (_hasBits0 & 1024) != 0; }
      }
      /// <summary>Clears the value of the "day_upl" field</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public void ClearDayUpl() {
        _hasBits0 &= ~1024;
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public double DayUplTrade {
        get { if ((_hasBits0 & 2048) != 0) { return dayUplTrade_; } else { return DayUplTradeDefaultValue; } }
        set {
          _hasBits0 |= 2048;
          dayUplTrade_ = value;
        }
      }
      /// <summary>Gets whether the "day_upl_trade" field is set</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public bool HasDayUplTrade {
        get { return (_hasBits0 & 2048) != 0; }
      }
      /// <summary>Clears the value of the "day_upl_trade" field</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public void ClearDayUplTrade() {
        _hasBits0 &= ~2048;
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public double DayUplUsd {
        get { if ((_hasBits0 & 4096) != 0) { return dayUplUsd_; } else { return DayUplUsdDefaultValue; } }
        set {
          _hasBits0 |= 4096;
          dayUplUsd_ = value;
        }
      }
      /// <summary>Gets whether the "day_upl_usd" field is set</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public bool HasDayUplUsd {
        get { return (_hasBits0 & 4096) != 0; }
      }
      /// <summary>Clears the value of the "day_upl_usd" field</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public void ClearDayUplUsd() {
        _hasBits0 &= ~4096;
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public double DayUplTradeUsd {
        get { if ((_hasBits0 & 8192) != 0) { return dayUplTradeUsd_; } else { return DayUplTradeUsdDefaultValue; } }
        set {
          _hasBits0 |= 8192;
          dayUplTradeUsd_ = value;
        }
      }
      /// <summary>Gets whether the "day_upl_trade_usd" field is set</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public bool HasDayUplTradeUsd {
        get { return (_hasBits0 & 8192) != 0; }
      }
      /// <summary>Clears the value of the "day_upl_trade_usd" field</summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public void ClearDayUplTradeUsd() {
        _hasBits0 &= ~8192;
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public override bool Equals(object other) {
        return Equals(other as AccountPositionProfit);
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public bool Equals(AccountPositionProfit other) {
        if (ReferenceEquals(other, null)) {
          return false;
        }
        if (ReferenceEquals(other, this)) {
          return true;
        }
        if (AccountId != other.AccountId) return false;
        if (ExchangeId != other.ExchangeId) return false;
        if (ContractId != other.ContractId) return false;
        if (MarketId != other.MarketId) return false;
        if (Delayed != other.Delayed) return false;
        if (!object.Equals(UpdateTime, other.UpdateTime)) return false;
        if (IsOptions != other.IsOptions) return false;
        if (HasData != other.HasData) return false;
        if (IsImplied != other.IsImplied) return false;
        if (!pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.Equals(Net, other.Net)) return false;
        if (!pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.Equals(Upl, other.Upl)) return false;
        if (!pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.Equals(UplTrade, other.UplTrade)) return false;
        if (!pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.Equals(Rpl, other.Rpl)) return false;
        if (!pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.Equals(UplUsd, other.UplUsd)) return false;
        if (!pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.Equals(UplTradeUsd, other.UplTradeUsd)) return false;
        if (!pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.Equals(RplUsd, other.RplUsd)) return false;
        if (!pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.Equals(DayNet, other.DayNet)) return false;
        if (!pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.Equals(DayRpl, other.DayRpl)) return false;
        if (!pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.Equals(DayRplUsd, other.DayRplUsd)) return false;
        if (!pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.Equals(DayUpl, other.DayUpl)) return false;
        if (!pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.Equals(DayUplTrade, other.DayUplTrade)) return false;
        if (!pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.Equals(DayUplUsd, other.DayUplUsd)) return false;
        if (!pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.Equals(DayUplTradeUsd, other.DayUplTradeUsd)) return false;
        return Equals(_unknownFields, other._unknownFields);
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public override int GetHashCode() {
        int hash = 1;
        if (AccountId.Length != 0) hash ^= AccountId.GetHashCode();
        if (ExchangeId.Length != 0) hash ^= ExchangeId.GetHashCode();
        if (ContractId.Length != 0) hash ^= ContractId.GetHashCode();
        if (MarketId.Length != 0) hash ^= MarketId.GetHashCode();
        if (Delayed != false) hash ^= Delayed.GetHashCode();
        if (updateTime_ != null) hash ^= UpdateTime.GetHashCode();
        if (IsOptions != false) hash ^= IsOptions.GetHashCode();
        if (HasData != false) hash ^= HasData.GetHashCode();
        if (IsImplied != false) hash ^= IsImplied.GetHashCode();
        if (HasNet) hash ^= pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.GetHashCode(Net);
        if (HasUpl) hash ^= pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.GetHashCode(Upl);
        if (HasUplTrade) hash ^= pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.GetHashCode(UplTrade);
        if (HasRpl) hash ^= pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.GetHashCode(Rpl);
        if (HasUplUsd) hash ^= pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.GetHashCode(UplUsd);
        if (HasUplTradeUsd) hash ^= pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.GetHashCode(UplTradeUsd);
        if (HasRplUsd) hash ^= pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.GetHashCode(RplUsd);
        if (HasDayNet) hash ^= pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.GetHashCode(DayNet);
        if (HasDayRpl) hash ^= pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.GetHashCode(DayRpl);
        if (HasDayRplUsd) hash ^= pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.GetHashCode(DayRplUsd);
        if (HasDayUpl) hash ^= pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.GetHashCode(DayUpl);
        if (HasDayUplTrade) hash ^= pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.GetHashCode(DayUplTrade);
        if (HasDayUplUsd) hash ^= pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.GetHashCode(DayUplUsd);
        if (HasDayUplTradeUsd) hash ^= pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.GetHashCode(DayUplTradeUsd);
        if (_unknownFields != null) {
          hash ^= _unknownFields.GetHashCode();
        }
        return hash;
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public override string ToString() {
        return pb::JsonFormatter.ToDiagnosticString(this);
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public void WriteTo(pb::CodedOutputStream output) {
        output.WriteRawMessage(this);
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      void pb::IBufferMessage.InternalWriteTo(ref pb::WriteContext output) {
        if (AccountId.Length != 0) {
          output.WriteRawTag(10);
          output.WriteString(AccountId);
        }
        if (ExchangeId.Length != 0) {
          output.WriteRawTag(18);
          output.WriteString(ExchangeId);
        }
        if (ContractId.Length != 0) {
          output.WriteRawTag(26);
          output.WriteString(ContractId);
        }
        if (MarketId.Length != 0) {
          output.WriteRawTag(34);
          output.WriteString(MarketId);
        }
        if (Delayed != false) {
          output.WriteRawTag(40);
          output.WriteBool(Delayed);
        }
        if (updateTime_ != null) {
          output.WriteRawTag(50);
          output.WriteMessage(UpdateTime);
        }
        if (IsOptions != false) {
          output.WriteRawTag(56);
          output.WriteBool(IsOptions);
        }
        if (HasData != false) {
          output.WriteRawTag(64);
          output.WriteBool(HasData);
        }
        if (IsImplied != false) {
          output.WriteRawTag(72);
          output.WriteBool(IsImplied);
        }
        if (HasNet) {
          output.WriteRawTag(81);
          output.WriteDouble(Net);
        }
        if (HasUpl) {
          output.WriteRawTag(89);
          output.WriteDouble(Upl);
        }
        if (HasUplTrade) {
          output.WriteRawTag(97);
          output.WriteDouble(UplTrade);
        }
        if (HasRpl) {
          output.WriteRawTag(105);
          output.WriteDouble(Rpl);
        }
        if (HasUplUsd) {
          output.WriteRawTag(113);
          output.WriteDouble(UplUsd);
        }
        if (HasUplTradeUsd) {
          output.WriteRawTag(121);
          output.WriteDouble(UplTradeUsd);
        }
        if (HasRplUsd) {
          output.WriteRawTag(129, 1);
          output.WriteDouble(RplUsd);
        }
        if (HasDayNet) {
          output.WriteRawTag(137, 1);
          output.WriteDouble(DayNet);
        }
        if (HasDayRpl) {
          output.WriteRawTag(145, 1);
          output.WriteDouble(DayRpl);
        }
        if (HasDayRplUsd) {
          output.WriteRawTag(153, 1);
          output.WriteDouble(DayRplUsd);
        }
        if (HasDayUpl) {
          output.WriteRawTag(161, 1);
          output.WriteDouble(DayUpl);
        }
        if (HasDayUplTrade) {
          output.WriteRawTag(169, 1);
          output.WriteDouble(DayUplTrade);
        }
        if (HasDayUplUsd) {
          output.WriteRawTag(177, 1);
          output.WriteDouble(DayUplUsd);
        }
        if (HasDayUplTradeUsd) {
          output.WriteRawTag(185, 1);
          output.WriteDouble(DayUplTradeUsd);
        }
        if (_unknownFields != null) {
          _unknownFields.WriteTo(ref output);
        }
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public int CalculateSize() {
        int size = 0;
        if (AccountId.Length != 0) {
          size += 1 + pb::CodedOutputStream.ComputeStringSize(AccountId);
        }
        if (ExchangeId.Length != 0) {
          size += 1 + pb::CodedOutputStream.ComputeStringSize(ExchangeId);
        }
        if (ContractId.Length != 0) {
          size += 1 + pb::CodedOutputStream.ComputeStringSize(ContractId);
        }
        if (MarketId.Length != 0) {
          size += 1 + pb::CodedOutputStream.ComputeStringSize(MarketId);
        }
        if (Delayed != false) {
          size += 1 + 1;
        }
        if (updateTime_ != null) {
          size += 1 + pb::CodedOutputStream.ComputeMessageSize(UpdateTime);
        }
        if (IsOptions != false) {
          size += 1 + 1;
        }
        if (HasData != false) {
          size += 1 + 1;
        }
        if (IsImplied != false) {
          size += 1 + 1;
        }
        if (HasNet) {
          size += 1 + 8;
        }
        if (HasUpl) {
          size += 1 + 8;
        }
        if (HasUplTrade) {
          size += 1 + 8;
        }
        if (HasRpl) {
          size += 1 + 8;
        }
        if (HasUplUsd) {
          size += 1 + 8;
        }
        if (HasUplTradeUsd) {
          size += 1 + 8;
        }
        if (HasRplUsd) {
          size += 2 + 8;
        }
        if (HasDayNet) {
          size += 2 + 8;
        }
        if (HasDayRpl) {
          size += 2 + 8;
        }
        if (HasDayRplUsd) {
          size += 2 + 8;
        }
        if (HasDayUpl) {
          size += 2 + 8;
        }
        if (HasDayUplTrade) {
          size += 2 + 8;
        }
        if (HasDayUplUsd) {
          size += 2 + 8;
        }
        if (HasDayUplTradeUsd) {
          size += 2 + 8;
        }
        if (_unknownFields != null) {
          size += _unknownFields.CalculateSize();
        }
        return size;
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public void MergeFrom(AccountPositionProfit other) {
        if (other == null) {
          return;
        }
        if (other.AccountId.Length != 0) {
          AccountId = other.AccountId;
        }
        if (other.ExchangeId.Length != 0) {
          ExchangeId = other.ExchangeId;
        }
        if (other.ContractId.Length != 0) {
          ContractId = other.ContractId;
        }
        if (other.MarketId.Length != 0) {
          MarketId = other.MarketId;
        }
        if (other.Delayed != false) {
          Delayed = other.Delayed;
        }
        if (other.updateTime_ != null) {
          if (updateTime_ == null) {
            UpdateTime = new global::Google.Protobuf.WellKnownTypes.Timestamp();
          }
          UpdateTime.MergeFrom(other.UpdateTime);
        }
        if (other.IsOptions != false) {
          IsOptions = other.IsOptions;
        }
        if (other.HasData != false) {
          HasData = other.HasData;
        }
        if (other.IsImplied != false) {
          IsImplied = other.IsImplied;
        }
        if (other.HasNet) {
          Net = other.Net;
        }
        if (other.HasUpl) {
          Upl = other.Upl;
        }
        if (other.HasUplTrade) {
          UplTrade = other.UplTrade;
        }
        if (other.HasRpl) {
          Rpl = other.Rpl;
        }
        if (other.HasUplUsd) {
          UplUsd = other.UplUsd;
        }
        if (other.HasUplTradeUsd) {
          UplTradeUsd = other.UplTradeUsd;
        }
        if (other.HasRplUsd) {
          RplUsd = other.RplUsd;
        }
        if (other.HasDayNet) {
          DayNet = other.DayNet;
        }
        if (other.HasDayRpl) {
          DayRpl = other.DayRpl;
        }
        if (other.HasDayRplUsd) {
          DayRplUsd = other.DayRplUsd;
        }
        if (other.HasDayUpl) {
          DayUpl = other.DayUpl;
        }
        if (other.HasDayUplTrade) {
          DayUplTrade = other.DayUplTrade;
        }
        if (other.HasDayUplUsd) {
          DayUplUsd = other.DayUplUsd;
        }
        if (other.HasDayUplTradeUsd) {
          DayUplTradeUsd = other.DayUplTradeUsd;
        }
        _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      public void MergeFrom(pb::CodedInputStream input) {
        input.ReadRawMessage(this);
      }

      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
      void pb::IBufferMessage.InternalMergeFrom(ref pb::ParseContext input) {
        uint tag;
        while ((tag = input.ReadTag()) != 0) {
        if ((tag & 7) == 4) {
          // Abort on any end group tag.
          return;
        }
        switch(tag) {
            default:
              _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, ref input);
              break;
            case 10: {
              AccountId = input.ReadString();
              break;
            }
            case 18: {
              ExchangeId = input.ReadString();
              break;
            }
            case 26: {
              ContractId = input.ReadString();
              break;
            }
            case 34: {
              MarketId = input.ReadString();
              break;
            }
            case 40: {
              Delayed = input.ReadBool();
              break;
            }
            case 50: {
              if (updateTime_ == null) {
                UpdateTime = new global::Google.Protobuf.WellKnownTypes.Timestamp();
              }
              input.ReadMessage(UpdateTime);
              break;
            }
            case 56: {
              IsOptions = input.ReadBool();
              break;
            }
            case 64: {
              HasData = input.ReadBool();
              break;
            }
            case 72: {
              IsImplied = input.ReadBool();
              break;
            }
            case 81: {
              Net = input.ReadDouble();
              break;
            }
            case 89: {
              Upl = input.ReadDouble();
              break;
            }
            case 97: {
              UplTrade = input.ReadDouble();
              break;
            }
            case 105: {
              Rpl = input.ReadDouble();
              break;
            }
            case 113: {
              UplUsd = input.ReadDouble();
              break;
            }
            case 121: {
              UplTradeUsd = input.ReadDouble();
              break;
            }
            case 129: {
              RplUsd = input.ReadDouble();
              break;
            }
            case 137: {
              DayNet = input.ReadDouble();
              break;
            }
            case 145: {
              DayRpl = input.ReadDouble();
              break;
            }
            case 153: {
              DayRplUsd = input.ReadDouble();
              break;
            }
            case 161: {
              DayUpl = input.ReadDouble();
              break;
            }
            case 169: {
              DayUplTrade = input.ReadDouble();
              break;
            }
            case 177: {
              DayUplUsd = input.ReadDouble();
              break;
            }
            case 185: {
              DayUplTradeUsd = input.ReadDouble();
              break;
            }
          }
        }
      }

    }

}

#endregion Designer generated code

/*
 * Holds one account's settings as a Protocol Buffers message of 36 scalar fields, and converts it
 * to and from the protobuf binary wire format. Writing goes from WriteTo through the stream to
 * InternalWriteTo, which emits only the fields that differ from their defaults, in field-number
 * order. CalculateSize must predict exactly those bytes. Reading goes through Parser or
 * MergeFrom(CodedInputStream) into InternalMergeFrom, which dispatches on each tag and keeps
 * unrecognised ones in _unknownFields. Writing, sizing, hashing and merging share that set and
 * treat a default value as absent, while Equals compares the set and every field.
 */
#pragma warning disable 1591, 0612, 3021, 8981
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace T4Proto.V1.Account {
  #region Messages
  /// <summary>
  /// AccountDetails
  /// </summary>
  [global::System.Diagnostics.DebuggerDisplay("{ToString(),nq}")]
  public sealed partial class AccountDetails : pb::IMessage<AccountDetails>
      , pb::IBufferMessage {
    /// <summary>
    /// Shared parser whose factory returns a new empty AccountDetails, so each parse starts from
    /// default values and merges the input into its own fresh instance.
    /// </summary>
    private static readonly pb::MessageParser<AccountDetails> _parser = new pb::MessageParser<AccountDetails>(() => new AccountDetails());
    /// <summary>
    /// Holds fields read from input whose tags match none of the cases in InternalMergeFrom. It
    /// stays null until one is seen. It is then written back, sized, hashed, compared and merged
    /// with the known fields, so such data survives a parse and re-serialize round trip.
    /// </summary>
    private pb::UnknownFieldSet _unknownFields;

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public static pb::MessageParser<AccountDetails> Parser { get { return _parser; } }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public static pbr::MessageDescriptor Descriptor {
      // Looks up this message's descriptor at position 5 in the message-type list of the
      // descriptor exposed by AccountReflection. The index must match where that descriptor
      // declares this message.
      get { return global::T4Proto.V1.Account.AccountReflection.Descriptor.MessageTypes[5]; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    pbr::MessageDescriptor pb::IMessage.Descriptor {
      get { return Descriptor; }
    }

    /// <summary>
    /// Leaves every field at its initializer: empty strings, zeros, false, the three enum defaults
    /// set on their fields, and no unknown-field set.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public AccountDetails() {
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public AccountDetails(AccountDetails other) : this() {
      // Every known field is a string, enum, bool, int or double. Strings are immutable in .NET,
      // so copying references and values leaves the two messages independent of each other.
      accountId_ = other.accountId_;
      accountName_ = other.accountName_;
      account_ = other.account_;
      enabled_ = other.enabled_;
      deleted_ = other.deleted_;
      maxClipSize_ = other.maxClipSize_;
      preTradeDisabled_ = other.preTradeDisabled_;
      positionRollover_ = other.positionRollover_;
      plRollover_ = other.plRollover_;
      firmId_ = other.firmId_;
      minBalance_ = other.minBalance_;
      marginPc_ = other.marginPc_;
      lossLimit_ = other.lossLimit_;
      lossLimitPc_ = other.lossLimitPc_;
      overnightMarginPc_ = other.overnightMarginPc_;
      orderRouting_ = other.orderRouting_;
      activeTimeStart_ = other.activeTimeStart_;
      activeTimeStop_ = other.activeTimeStop_;
      warningThresholdPl_ = other.warningThresholdPl_;
      warningThresholdLossLimit_ = other.warningThresholdLossLimit_;
      warningThresholdMargin_ = other.warningThresholdMargin_;
      firm_ = other.firm_;
      mode_ = other.mode_;
      maxAccountPosition_ = other.maxAccountPosition_;
      dayLossLimit_ = other.dayLossLimit_;
      displayName_ = other.displayName_;
      wideMarket_ = other.wideMarket_;
      usePlForMargin_ = other.usePlForMargin_;
      marginType_ = other.marginType_;
      riskDetails_ = other.riskDetails_;
      priceBanding_ = other.priceBanding_;
      dayLossLimitPc_ = other.dayLossLimitPc_;
      optionsSettlement_ = other.optionsSettlement_;
      groupName_ = other.groupName_;
      usePremiumForMargin_ = other.usePremiumForMargin_;
      warningThresholdMinNetEquity_ = other.warningThresholdMinNetEquity_;
      // The unknown-field set is cloned rather than shared, so that a later merge into either
      // message cannot alter the other's set.
      _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public AccountDetails Clone() {
      // Copies the message through the copy constructor. The result is equal to the original under
      // Equals until either one is changed.
      return new AccountDetails(this);
    }

    /// <summary>Field number for the "account_id" field.</summary>
    public const int AccountIdFieldNumber = 1;
    /// <summary>
    /// Like every string field here, this starts as the empty string and can never become null,
    /// because the setter rejects null. The empty string is also the value the write, size, hash
    /// and merge paths skip.
    /// </summary>
    private string accountId_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public string AccountId {
      get { return accountId_; }
      set {
        // ProtoPreconditions.CheckNotNull throws ArgumentNullException for null and otherwise
        // returns the value unchanged. Assigning null therefore leaves the old value in place.
        accountId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "account_name" field.</summary>
    public const int AccountNameFieldNumber = 2;
    private string accountName_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public string AccountName {
      get { return accountName_; }
      set {
        accountName_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "account" field.</summary>
    public const int AccountFieldNumber = 3;
    private string account_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public string Account {
      get { return account_; }
      set {
        account_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "enabled" field.</summary>
    public const int EnabledFieldNumber = 4;
    /// <summary>
    /// Starts as AccountEnabled.Enabled, which the write, size, hash and merge paths treat as
    /// unset. Only other values go on the wire, and merging a message whose Enabled is Enabled
    /// never overwrites a different value already here.
    /// </summary>
    private global::T4Proto.V1.Common.AccountEnabled enabled_ = global::T4Proto.V1.Common.AccountEnabled.Enabled;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Common.AccountEnabled Enabled {
      get { return enabled_; }
      set {
        enabled_ = value;
      }
    }

    /// <summary>Field number for the "deleted" field.</summary>
    public const int DeletedFieldNumber = 5;
    private bool deleted_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public bool Deleted {
      get { return deleted_; }
      set {
        deleted_ = value;
      }
    }

    /// <summary>Field number for the "max_clip_size" field.</summary>
    public const int MaxClipSizeFieldNumber = 6;
    /// <summary>
    /// No range check is applied to this or any other int field, so negative values are stored and
    /// serialized. CalculateSize shows what they cost on the wire.
    /// </summary>
    private int maxClipSize_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int MaxClipSize {
      get { return maxClipSize_; }
      set {
        maxClipSize_ = value;
      }
    }

    /// <summary>Field number for the "pre_trade_disabled" field.</summary>
    public const int PreTradeDisabledFieldNumber = 7;
    private bool preTradeDisabled_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public bool PreTradeDisabled {
      get { return preTradeDisabled_; }
      set {
        preTradeDisabled_ = value;
      }
    }

    /// <summary>Field number for the "position_rollover" field.</summary>
    public const int PositionRolloverFieldNumber = 8;
    private bool positionRollover_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public bool PositionRollover {
      get { return positionRollover_; }
      set {
        positionRollover_ = value;
      }
    }

    /// <summary>Field number for the "pl_rollover" field.</summary>
    public const int PlRolloverFieldNumber = 9;
    private bool plRollover_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public bool PlRollover {
      get { return plRollover_; }
      set {
        plRollover_ = value;
      }
    }

    /// <summary>Field number for the "firm_id" field.</summary>
    public const int FirmIdFieldNumber = 10;
    private string firmId_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public string FirmId {
      get { return firmId_; }
      set {
        firmId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "min_balance" field.</summary>
    public const int MinBalanceFieldNumber = 11;
    private double minBalance_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public double MinBalance {
      get { return minBalance_; }
      set {
        minBalance_ = value;
      }
    }

    /// <summary>Field number for the "margin_pc" field.</summary>
    public const int MarginPcFieldNumber = 12;
    private int marginPc_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int MarginPc {
      get { return marginPc_; }
      set {
        marginPc_ = value;
      }
    }

    /// <summary>Field number for the "loss_limit" field.</summary>
    public const int LossLimitFieldNumber = 13;
    private double lossLimit_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public double LossLimit {
      get { return lossLimit_; }
      set {
        lossLimit_ = value;
      }
    }

    /// <summary>Field number for the "loss_limit_pc" field.</summary>
    public const int LossLimitPcFieldNumber = 14;
    private int lossLimitPc_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int LossLimitPc {
      get { return lossLimitPc_; }
      set {
        lossLimitPc_ = value;
      }
    }

    /// <summary>Field number for the "overnight_margin_pc" field.</summary>
    public const int OvernightMarginPcFieldNumber = 15;
    private int overnightMarginPc_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int OvernightMarginPc {
      get { return overnightMarginPc_; }
      set {
        overnightMarginPc_ = value;
      }
    }

    /// <summary>Field number for the "order_routing" field.</summary>
    public const int OrderRoutingFieldNumber = 16;
    private bool orderRouting_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public bool OrderRouting {
      get { return orderRouting_; }
      set {
        orderRouting_ = value;
      }
    }

    /// <summary>Field number for the "active_time_start" field.</summary>
    public const int ActiveTimeStartFieldNumber = 17;
    /// <summary>
    /// The setter imposes no format on this text. Any non-null string is stored exactly as given.
    /// </summary>
    private string activeTimeStart_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public string ActiveTimeStart {
      get { return activeTimeStart_; }
      set {
        activeTimeStart_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "active_time_stop" field.</summary>
    public const int ActiveTimeStopFieldNumber = 18;
    private string activeTimeStop_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public string ActiveTimeStop {
      get { return activeTimeStop_; }
      set {
        activeTimeStop_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "warning_threshold_pl" field.</summary>
    public const int WarningThresholdPlFieldNumber = 19;
    private int warningThresholdPl_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int WarningThresholdPl {
      get { return warningThresholdPl_; }
      set {
        warningThresholdPl_ = value;
      }
    }

    /// <summary>Field number for the "warning_threshold_loss_limit" field.</summary>
    public const int WarningThresholdLossLimitFieldNumber = 20;
    private int warningThresholdLossLimit_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int WarningThresholdLossLimit {
      get { return warningThresholdLossLimit_; }
      set {
        warningThresholdLossLimit_ = value;
      }
    }

    /// <summary>Field number for the "warning_threshold_margin" field.</summary>
    public const int WarningThresholdMarginFieldNumber = 21;
    private int warningThresholdMargin_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int WarningThresholdMargin {
      get { return warningThresholdMargin_; }
      set {
        warningThresholdMargin_ = value;
      }
    }

    /// <summary>Field number for the "firm" field.</summary>
    public const int FirmFieldNumber = 22;
    private string firm_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public string Firm {
      get { return firm_; }
      set {
        firm_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "mode" field.</summary>
    public const int ModeFieldNumber = 23;
    /// <summary>
    /// Starts as AccountMode.Practice, the value the write, size, hash and merge paths skip. A
    /// parsed message that carries no mode field therefore reads back as Practice.
    /// </summary>
    private global::T4Proto.V1.Common.AccountMode mode_ = global::T4Proto.V1.Common.AccountMode.Practice;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Common.AccountMode Mode {
      get { return mode_; }
      set {
        mode_ = value;
      }
    }

    /// <summary>Field number for the "max_account_position" field.</summary>
    public const int MaxAccountPositionFieldNumber = 24;
    private int maxAccountPosition_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int MaxAccountPosition {
      get { return maxAccountPosition_; }
      set {
        maxAccountPosition_ = value;
      }
    }

    /// <summary>Field number for the "day_loss_limit" field.</summary>
    public const int DayLossLimitFieldNumber = 25;
    private double dayLossLimit_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public double DayLossLimit {
      get { return dayLossLimit_; }
      set {
        dayLossLimit_ = value;
      }
    }

    /// <summary>Field number for the "display_name" field.</summary>
    public const int DisplayNameFieldNumber = 26;
    private string displayName_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public string DisplayName {
      get { return displayName_; }
      set {
        displayName_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "wide_market" field.</summary>
    public const int WideMarketFieldNumber = 27;
    private int wideMarket_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int WideMarket {
      get { return wideMarket_; }
      set {
        wideMarket_ = value;
      }
    }

    /// <summary>Field number for the "use_pl_for_margin" field.</summary>
    public const int UsePlForMarginFieldNumber = 28;
    private bool usePlForMargin_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public bool UsePlForMargin {
      get { return usePlForMargin_; }
      set {
        usePlForMargin_ = value;
      }
    }

    /// <summary>Field number for the "margin_type" field.</summary>
    public const int MarginTypeFieldNumber = 29;
    /// <summary>
    /// Starts as AccountMarginType.UsePlatform. As with the other enum fields, this default is
    /// never written, and merging a message that holds it leaves this field unchanged.
    /// </summary>
    private global::T4Proto.V1.Common.AccountMarginType marginType_ = global::T4Proto.V1.Common.AccountMarginType.UsePlatform;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Common.AccountMarginType MarginType {
      get { return marginType_; }
      set {
        marginType_ = value;
      }
    }

    /// <summary>Field number for the "risk_details" field.</summary>
    public const int RiskDetailsFieldNumber = 30;
    private string riskDetails_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public string RiskDetails {
      get { return riskDetails_; }
      set {
        riskDetails_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "price_banding" field.</summary>
    public const int PriceBandingFieldNumber = 31;
    private int priceBanding_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int PriceBanding {
      get { return priceBanding_; }
      set {
        priceBanding_ = value;
      }
    }

    /// <summary>Field number for the "day_loss_limit_pc" field.</summary>
    public const int DayLossLimitPcFieldNumber = 32;
    private int dayLossLimitPc_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int DayLossLimitPc {
      get { return dayLossLimitPc_; }
      set {
        dayLossLimitPc_ = value;
      }
    }

    /// <summary>Field number for the "options_settlement" field.</summary>
    public const int OptionsSettlementFieldNumber = 33;
    private bool optionsSettlement_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public bool OptionsSettlement {
      get { return optionsSettlement_; }
      set {
        optionsSettlement_ = value;
      }
    }

    /// <summary>Field number for the "group_name" field.</summary>
    public const int GroupNameFieldNumber = 34;
    private string groupName_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public string GroupName {
      get { return groupName_; }
      set {
        groupName_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "use_premium_for_margin" field.</summary>
    public const int UsePremiumForMarginFieldNumber = 35;
    private bool usePremiumForMargin_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public bool UsePremiumForMargin {
      get { return usePremiumForMargin_; }
      set {
        usePremiumForMargin_ = value;
      }
    }

    /// <summary>Field number for the "warning_threshold_min_net_equity" field.</summary>
    public const int WarningThresholdMinNetEquityFieldNumber = 36;
    /// <summary>
    /// Field 36 has the highest number in this message. Its two-byte tag (161, 2) is the last one
    /// the writer emits, and 289 is the highest case the parser matches.
    /// </summary>
    private double warningThresholdMinNetEquity_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public double WarningThresholdMinNetEquity {
      get { return warningThresholdMinNetEquity_; }
      set {
        warningThresholdMinNetEquity_ = value;
      }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public override bool Equals(object other) {
      // Any argument that is not an AccountDetails, including null, becomes null through the as
      // cast and so compares unequal.
      return Equals(other as AccountDetails);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public bool Equals(AccountDetails other) {
      // Null is never equal, and the same reference short-circuits to true before the
      // field-by-field walk.
      if (ReferenceEquals(other, null)) {
        return false;
      }
      if (ReferenceEquals(other, this)) {
        return true;
      }
      // Strings compare with the == operator, which is ordinal and case-sensitive, so "ABC" and
      // "abc" count as different.
      if (AccountId != other.AccountId) return false;
      if (AccountName != other.AccountName) return false;
      if (Account != other.Account) return false;
      if (Enabled != other.Enabled) return false;
      if (Deleted != other.Deleted) return false;
      if (MaxClipSize != other.MaxClipSize) return false;
      if (PreTradeDisabled != other.PreTradeDisabled) return false;
      if (PositionRollover != other.PositionRollover) return false;
      if (PlRollover != other.PlRollover) return false;
      if (FirmId != other.FirmId) return false;
      // Doubles compare by bit pattern, not with ==. NaN therefore equals NaN, so a message
      // holding NaN still equals itself and its clone, while 0.0 and -0.0 are treated as
      // different.
      if (!pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.Equals(MinBalance, other.MinBalance)) return false;
      if (MarginPc != other.MarginPc) return false;
      if (!pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.Equals(LossLimit, other.LossLimit)) return false;
      if (LossLimitPc != other.LossLimitPc) return false;
      if (OvernightMarginPc != other.OvernightMarginPc) return false;
      if (OrderRouting != other.OrderRouting) return false;
      if (ActiveTimeStart != other.ActiveTimeStart) return false;
      if (ActiveTimeStop != other.ActiveTimeStop) return false;
      if (WarningThresholdPl != other.WarningThresholdPl) return false;
      if (WarningThresholdLossLimit != other.WarningThresholdLossLimit) return false;
      if (WarningThresholdMargin != other.WarningThresholdMargin) return false;
      if (Firm != other.Firm) return false;
      if (Mode != other.Mode) return false;
      if (MaxAccountPosition != other.MaxAccountPosition) return false;
      if (!pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.Equals(DayLossLimit, other.DayLossLimit)) return false;
      if (DisplayName != other.DisplayName) return false;
      if (WideMarket != other.WideMarket) return false;
      if (UsePlForMargin != other.UsePlForMargin) return false;
      if (MarginType != other.MarginType) return false;
      if (RiskDetails != other.RiskDetails) return false;
      if (PriceBanding != other.PriceBanding) return false;
      if (DayLossLimitPc != other.DayLossLimitPc) return false;
      if (OptionsSettlement != other.OptionsSettlement) return false;
      if (GroupName != other.GroupName) return false;
      if (UsePremiumForMargin != other.UsePremiumForMargin) return false;
      if (!pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.Equals(WarningThresholdMinNetEquity, other.WarningThresholdMinNetEquity)) return false;
      // Unknown-field sets are compared last through object.Equals, which treats two nulls as
      // equal. A message that parsed an unrecognised field is therefore unequal to one that did
      // not, even when every known field matches.
      return Equals(_unknownFields, other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public override int GetHashCode() {
      // Starts at 1 and XORs in the hash of each field that differs from its default, so default
      // fields contribute nothing. A fresh message with no unknown fields hashes to exactly 1.
      int hash = 1;
      if (AccountId.Length != 0) hash ^= AccountId.GetHashCode();
      if (AccountName.Length != 0) hash ^= AccountName.GetHashCode();
      if (Account.Length != 0) hash ^= Account.GetHashCode();
      // Enum fields are skipped when they hold the same default member that the writer and merger
      // skip, keeping the hash aligned with what counts as set.
      if (Enabled != global::T4Proto.V1.Common.AccountEnabled.Enabled) hash ^= Enabled.GetHashCode();
      if (Deleted != false) hash ^= Deleted.GetHashCode();
      if (MaxClipSize != 0) hash ^= MaxClipSize.GetHashCode();
      if (PreTradeDisabled != false) hash ^= PreTradeDisabled.GetHashCode();
      if (PositionRollover != false) hash ^= PositionRollover.GetHashCode();
      if (PlRollover != false) hash ^= PlRollover.GetHashCode();
      if (FirmId.Length != 0) hash ^= FirmId.GetHashCode();
      // Uses the bitwise comparer's hash to match Equals. The 0D guard also skips negative zero,
      // because -0.0 != 0D is false.
      if (MinBalance != 0D) hash ^= pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.GetHashCode(MinBalance);
      if (MarginPc != 0) hash ^= MarginPc.GetHashCode();
      if (LossLimit != 0D) hash ^= pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.GetHashCode(LossLimit);
      if (LossLimitPc != 0) hash ^= LossLimitPc.GetHashCode();
      if (OvernightMarginPc != 0) hash ^= OvernightMarginPc.GetHashCode();
      if (OrderRouting != false) hash ^= OrderRouting.GetHashCode();
      if (ActiveTimeStart.Length != 0) hash ^= ActiveTimeStart.GetHashCode();
      if (ActiveTimeStop.Length != 0) hash ^= ActiveTimeStop.GetHashCode();
      if (WarningThresholdPl != 0) hash ^= WarningThresholdPl.GetHashCode();
      if (WarningThresholdLossLimit != 0) hash ^= WarningThresholdLossLimit.GetHashCode();
      if (WarningThresholdMargin != 0) hash ^= WarningThresholdMargin.GetHashCode();
      if (Firm.Length != 0) hash ^= Firm.GetHashCode();
      if (Mode != global::T4Proto.V1.Common.AccountMode.Practice) hash ^= Mode.GetHashCode();
      if (MaxAccountPosition != 0) hash ^= MaxAccountPosition.GetHashCode();
      if (DayLossLimit != 0D) hash ^= pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.GetHashCode(DayLossLimit);
      if (DisplayName.Length != 0) hash ^= DisplayName.GetHashCode();
      if (WideMarket != 0) hash ^= WideMarket.GetHashCode();
      if (UsePlForMargin != false) hash ^= UsePlForMargin.GetHashCode();
      if (MarginType != global::T4Proto.V1.Common.AccountMarginType.UsePlatform) hash ^= MarginType.GetHashCode();
      if (RiskDetails.Length != 0) hash ^= RiskDetails.GetHashCode();
      if (PriceBanding != 0) hash ^= PriceBanding.GetHashCode();
      if (DayLossLimitPc != 0) hash ^= DayLossLimitPc.GetHashCode();
      if (OptionsSettlement != false) hash ^= OptionsSettlement.GetHashCode();
      if (GroupName.Length != 0) hash ^= GroupName.GetHashCode();
      if (UsePremiumForMargin != false) hash ^= UsePremiumForMargin.GetHashCode();
      if (WarningThresholdMinNetEquity != 0D) hash ^= pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.GetHashCode(WarningThresholdMinNetEquity);
      // Unknown fields add to the hash only once a set exists, so a message that never saw an
      // unrecognised tag is unaffected.
      if (_unknownFields != null) {
        hash ^= _unknownFields.GetHashCode();
      }
      return hash;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public override string ToString() {
      // Renders the message as JSON text through JsonFormatter.ToDiagnosticString. The
      // DebuggerDisplay attribute on the class shows this string.
      return pb::JsonFormatter.ToDiagnosticString(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public void WriteTo(pb::CodedOutputStream output) {
      // Hands the message to the stream, which calls InternalWriteTo through the IBufferMessage
      // interface. The library's ToByteArray sizes its buffer with CalculateSize before writing,
      // so the two methods must agree byte for byte.
      output.WriteRawMessage(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    void pb::IBufferMessage.InternalWriteTo(ref pb::WriteContext output) {
      // Fields go out in ascending field-number order, each only when it differs from its default,
      // so an all-default message with no unknown fields writes zero bytes. Each tag is (field
      // number << 3) | wire type. Field 1 with the length-delimited type 2 gives 8 + 2 = 10,
      // followed by the string's length prefix and UTF-8 bytes.
      if (AccountId.Length != 0) {
        output.WriteRawTag(10);
        output.WriteString(AccountId);
      }
      if (AccountName.Length != 0) {
        output.WriteRawTag(18);
        output.WriteString(AccountName);
      }
      if (Account.Length != 0) {
        output.WriteRawTag(26);
        output.WriteString(Account);
      }
      if (Enabled != global::T4Proto.V1.Common.AccountEnabled.Enabled) {
        // Field 4 is a varint (type 0), so its tag is 4 << 3 = 32. The enum's integer value is
        // written, so named and unnamed values alike round-trip.
        output.WriteRawTag(32);
        output.WriteEnum((int) Enabled);
      }
      if (Deleted != false) {
        // Field 5 as a varint gives the tag 40. WriteBool writes the single byte 1, since false
        // never reaches this point.
        output.WriteRawTag(40);
        output.WriteBool(Deleted);
      }
      if (MaxClipSize != 0) {
        output.WriteRawTag(48);
        output.WriteInt32(MaxClipSize);
      }
      if (PreTradeDisabled != false) {
        output.WriteRawTag(56);
        output.WriteBool(PreTradeDisabled);
      }
      if (PositionRollover != false) {
        output.WriteRawTag(64);
        output.WriteBool(PositionRollover);
      }
      if (PlRollover != false) {
        output.WriteRawTag(72);
        output.WriteBool(PlRollover);
      }
      if (FirmId.Length != 0) {
        output.WriteRawTag(82);
        output.WriteString(FirmId);
      }
      if (MinBalance != 0D) {
        // Field 11 with wire type 1 (fixed 64-bit) gives 88 + 1 = 89. The double follows as 8
        // little-endian bytes.
        output.WriteRawTag(89);
        output.WriteDouble(MinBalance);
      }
      if (MarginPc != 0) {
        output.WriteRawTag(96);
        output.WriteInt32(MarginPc);
      }
      if (LossLimit != 0D) {
        output.WriteRawTag(105);
        output.WriteDouble(LossLimit);
      }
      if (LossLimitPc != 0) {
        output.WriteRawTag(112);
        output.WriteInt32(LossLimitPc);
      }
      if (OvernightMarginPc != 0) {
        output.WriteRawTag(120);
        output.WriteInt32(OvernightMarginPc);
      }
      if (OrderRouting != false) {
        // From field 16 on, the tag varint needs two bytes. 16 << 3 = 128 encodes as 0x80 0x01,
        // written here as the pair 128, 1. Field 15, at 120, was the last tag that fits in one
        // byte.
        output.WriteRawTag(128, 1);
        output.WriteBool(OrderRouting);
      }
      if (ActiveTimeStart.Length != 0) {
        output.WriteRawTag(138, 1);
        output.WriteString(ActiveTimeStart);
      }
      if (ActiveTimeStop.Length != 0) {
        output.WriteRawTag(146, 1);
        output.WriteString(ActiveTimeStop);
      }
      if (WarningThresholdPl != 0) {
        output.WriteRawTag(152, 1);
        output.WriteInt32(WarningThresholdPl);
      }
      if (WarningThresholdLossLimit != 0) {
        output.WriteRawTag(160, 1);
        output.WriteInt32(WarningThresholdLossLimit);
      }
      if (WarningThresholdMargin != 0) {
        output.WriteRawTag(168, 1);
        output.WriteInt32(WarningThresholdMargin);
      }
      if (Firm.Length != 0) {
        output.WriteRawTag(178, 1);
        output.WriteString(Firm);
      }
      if (Mode != global::T4Proto.V1.Common.AccountMode.Practice) {
        output.WriteRawTag(184, 1);
        output.WriteEnum((int) Mode);
      }
      if (MaxAccountPosition != 0) {
        output.WriteRawTag(192, 1);
        output.WriteInt32(MaxAccountPosition);
      }
      if (DayLossLimit != 0D) {
        output.WriteRawTag(201, 1);
        output.WriteDouble(DayLossLimit);
      }
      if (DisplayName.Length != 0) {
        output.WriteRawTag(210, 1);
        output.WriteString(DisplayName);
      }
      if (WideMarket != 0) {
        output.WriteRawTag(216, 1);
        output.WriteInt32(WideMarket);
      }
      if (UsePlForMargin != false) {
        output.WriteRawTag(224, 1);
        output.WriteBool(UsePlForMargin);
      }
      if (MarginType != global::T4Proto.V1.Common.AccountMarginType.UsePlatform) {
        output.WriteRawTag(232, 1);
        output.WriteEnum((int) MarginType);
      }
      if (RiskDetails.Length != 0) {
        output.WriteRawTag(242, 1);
        output.WriteString(RiskDetails);
      }
      if (PriceBanding != 0) {
        output.WriteRawTag(248, 1);
        output.WriteInt32(PriceBanding);
      }
      if (DayLossLimitPc != 0) {
        // Field 32 gives 32 << 3 = 256. Its low seven bits are 0, which with the continuation bit
        // becomes 128, and 256 >> 7 = 2, hence the bytes 128, 2.
        output.WriteRawTag(128, 2);
        output.WriteInt32(DayLossLimitPc);
      }
      if (OptionsSettlement != false) {
        output.WriteRawTag(136, 2);
        output.WriteBool(OptionsSettlement);
      }
      if (GroupName.Length != 0) {
        output.WriteRawTag(146, 2);
        output.WriteString(GroupName);
      }
      if (UsePremiumForMargin != false) {
        output.WriteRawTag(152, 2);
        output.WriteBool(UsePremiumForMargin);
      }
      if (WarningThresholdMinNetEquity != 0D) {
        // Field 36 as fixed 64-bit gives 36 << 3 | 1 = 289. 289 & 127 = 33, which with the
        // continuation bit becomes 161, and 289 >> 7 = 2, giving 161, 2.
        output.WriteRawTag(161, 2);
        output.WriteDouble(WarningThresholdMinNetEquity);
      }
      if (_unknownFields != null) {
        // Unknown fields are written after every known field. If the input interleaved them with
        // known fields, the output order differs from the input's.
        _unknownFields.WriteTo(ref output);
      }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int CalculateSize() {
      // Must count exactly the bytes InternalWriteTo emits, using the same default checks in the
      // same order. A tag costs 1 byte for fields 1 to 15 and 2 bytes for fields 16 to 36,
      // matching the one- and two-byte tags written there.
      int size = 0;
      if (AccountId.Length != 0) {
        // ComputeStringSize covers the length prefix plus the UTF-8 bytes. For example, an
        // AccountId of "ACC1" costs 1 (tag) + 1 (length 4) + 4 = 6 bytes.
        size += 1 + pb::CodedOutputStream.ComputeStringSize(AccountId);
      }
      if (AccountName.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(AccountName);
      }
      if (Account.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(Account);
      }
      if (Enabled != global::T4Proto.V1.Common.AccountEnabled.Enabled) {
        size += 1 + pb::CodedOutputStream.ComputeEnumSize((int) Enabled);
      }
      if (Deleted != false) {
        // A true bool is always one varint byte, so tag plus value is a constant 2.
        size += 1 + 1;
      }
      if (MaxClipSize != 0) {
        // An int32 varint grows with its magnitude. A MaxClipSize of 300 needs 2 bytes (300 ≥
        // 128), for a total of 3. A negative value is sign-extended to 64 bits and takes 10 bytes,
        // for a total of 11.
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(MaxClipSize);
      }
      if (PreTradeDisabled != false) {
        size += 1 + 1;
      }
      if (PositionRollover != false) {
        size += 1 + 1;
      }
      if (PlRollover != false) {
        size += 1 + 1;
      }
      if (FirmId.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(FirmId);
      }
      if (MinBalance != 0D) {
        // Doubles use the fixed 64-bit wire type, so the payload is always 8 bytes whatever the
        // value.
        size += 1 + 8;
      }
      if (MarginPc != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(MarginPc);
      }
      if (LossLimit != 0D) {
        size += 1 + 8;
      }
      if (LossLimitPc != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(LossLimitPc);
      }
      if (OvernightMarginPc != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(OvernightMarginPc);
      }
      if (OrderRouting != false) {
        // Two bytes of tag, since this is field 16, plus the one-byte bool.
        size += 2 + 1;
      }
      if (ActiveTimeStart.Length != 0) {
        size += 2 + pb::CodedOutputStream.ComputeStringSize(ActiveTimeStart);
      }
      if (ActiveTimeStop.Length != 0) {
        size += 2 + pb::CodedOutputStream.ComputeStringSize(ActiveTimeStop);
      }
      if (WarningThresholdPl != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(WarningThresholdPl);
      }
      if (WarningThresholdLossLimit != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(WarningThresholdLossLimit);
      }
      if (WarningThresholdMargin != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(WarningThresholdMargin);
      }
      if (Firm.Length != 0) {
        size += 2 + pb::CodedOutputStream.ComputeStringSize(Firm);
      }
      if (Mode != global::T4Proto.V1.Common.AccountMode.Practice) {
        size += 2 + pb::CodedOutputStream.ComputeEnumSize((int) Mode);
      }
      if (MaxAccountPosition != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(MaxAccountPosition);
      }
      if (DayLossLimit != 0D) {
        // Field 25 has a two-byte tag, so a nonzero double costs 2 + 8 = 10 bytes.
        size += 2 + 8;
      }
      if (DisplayName.Length != 0) {
        size += 2 + pb::CodedOutputStream.ComputeStringSize(DisplayName);
      }
      if (WideMarket != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(WideMarket);
      }
      if (UsePlForMargin != false) {
        size += 2 + 1;
      }
      if (MarginType != global::T4Proto.V1.Common.AccountMarginType.UsePlatform) {
        size += 2 + pb::CodedOutputStream.ComputeEnumSize((int) MarginType);
      }
      if (RiskDetails.Length != 0) {
        size += 2 + pb::CodedOutputStream.ComputeStringSize(RiskDetails);
      }
      if (PriceBanding != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(PriceBanding);
      }
      if (DayLossLimitPc != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(DayLossLimitPc);
      }
      if (OptionsSettlement != false) {
        size += 2 + 1;
      }
      if (GroupName.Length != 0) {
        size += 2 + pb::CodedOutputStream.ComputeStringSize(GroupName);
      }
      if (UsePremiumForMargin != false) {
        size += 2 + 1;
      }
      if (WarningThresholdMinNetEquity != 0D) {
        size += 2 + 8;
      }
      if (_unknownFields != null) {
        // Unknown fields add their own computed size, matching the bytes appended at the end of
        // InternalWriteTo.
        size += _unknownFields.CalculateSize();
      }
      return size;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public void MergeFrom(AccountDetails other) {
      // Merging from null does nothing rather than throwing.
      if (other == null) {
        return;
      }
      // A field is copied only when the source holds a non-default value, so merging can set
      // fields but never clear them. For example, merging a message with MaxClipSize 0 into one
      // with 5 leaves 5. Non-default values simply overwrite, so with several merges the last
      // non-default value wins.
      if (other.AccountId.Length != 0) {
        AccountId = other.AccountId;
      }
      if (other.AccountName.Length != 0) {
        AccountName = other.AccountName;
      }
      if (other.Account.Length != 0) {
        Account = other.Account;
      }
      // A source whose Enabled is the default Enabled member cannot switch a disabled value here
      // back, because that member is skipped like any default.
      if (other.Enabled != global::T4Proto.V1.Common.AccountEnabled.Enabled) {
        Enabled = other.Enabled;
      }
      if (other.Deleted != false) {
        Deleted = other.Deleted;
      }
      if (other.MaxClipSize != 0) {
        MaxClipSize = other.MaxClipSize;
      }
      if (other.PreTradeDisabled != false) {
        PreTradeDisabled = other.PreTradeDisabled;
      }
      if (other.PositionRollover != false) {
        PositionRollover = other.PositionRollover;
      }
      if (other.PlRollover != false) {
        PlRollover = other.PlRollover;
      }
      if (other.FirmId.Length != 0) {
        FirmId = other.FirmId;
      }
      // The != 0D test also treats negative zero as unset, so a -0.0 in the source does not
      // overwrite this value.
      if (other.MinBalance != 0D) {
        MinBalance = other.MinBalance;
      }
      if (other.MarginPc != 0) {
        MarginPc = other.MarginPc;
      }
      if (other.LossLimit != 0D) {
        LossLimit = other.LossLimit;
      }
      if (other.LossLimitPc != 0) {
        LossLimitPc = other.LossLimitPc;
      }
      if (other.OvernightMarginPc != 0) {
        OvernightMarginPc = other.OvernightMarginPc;
      }
      if (other.OrderRouting != false) {
        OrderRouting = other.OrderRouting;
      }
      if (other.ActiveTimeStart.Length != 0) {
        ActiveTimeStart = other.ActiveTimeStart;
      }
      if (other.ActiveTimeStop.Length != 0) {
        ActiveTimeStop = other.ActiveTimeStop;
      }
      if (other.WarningThresholdPl != 0) {
        WarningThresholdPl = other.WarningThresholdPl;
      }
      if (other.WarningThresholdLossLimit != 0) {
        WarningThresholdLossLimit = other.WarningThresholdLossLimit;
      }
      if (other.WarningThresholdMargin != 0) {
        WarningThresholdMargin = other.WarningThresholdMargin;
      }
      if (other.Firm.Length != 0) {
        Firm = other.Firm;
      }
      if (other.Mode != global::T4Proto.V1.Common.AccountMode.Practice) {
        Mode = other.Mode;
      }
      if (other.MaxAccountPosition != 0) {
        MaxAccountPosition = other.MaxAccountPosition;
      }
      if (other.DayLossLimit != 0D) {
        DayLossLimit = other.DayLossLimit;
      }
      if (other.DisplayName.Length != 0) {
        DisplayName = other.DisplayName;
      }
      if (other.WideMarket != 0) {
        WideMarket = other.WideMarket;
      }
      if (other.UsePlForMargin != false) {
        UsePlForMargin = other.UsePlForMargin;
      }
      if (other.MarginType != global::T4Proto.V1.Common.AccountMarginType.UsePlatform) {
        MarginType = other.MarginType;
      }
      if (other.RiskDetails.Length != 0) {
        RiskDetails = other.RiskDetails;
      }
      if (other.PriceBanding != 0) {
        PriceBanding = other.PriceBanding;
      }
      if (other.DayLossLimitPc != 0) {
        DayLossLimitPc = other.DayLossLimitPc;
      }
      if (other.OptionsSettlement != false) {
        OptionsSettlement = other.OptionsSettlement;
      }
      if (other.GroupName.Length != 0) {
        GroupName = other.GroupName;
      }
      if (other.UsePremiumForMargin != false) {
        UsePremiumForMargin = other.UsePremiumForMargin;
      }
      if (other.WarningThresholdMinNetEquity != 0D) {
        WarningThresholdMinNetEquity = other.WarningThresholdMinNetEquity;
      }
      // The source's unknown fields are added to this message's set, which is created if needed.
      // The source's own set is not modified.
      _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public void MergeFrom(pb::CodedInputStream input) {
      // Hands off to the stream, which runs InternalMergeFrom. Fields already set keep their
      // values unless the input carries them, so parsing into a used instance merges rather than
      // replaces.
      input.ReadRawMessage(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    void pb::IBufferMessage.InternalMergeFrom(ref pb::ParseContext input) {
      uint tag;
      // Reads tags until ReadTag returns 0, which marks the end of the input or of the enclosing
      // length-limited message. A field seen more than once ends with the value read last.
      while ((tag = input.ReadTag()) != 0) {
      // Wire type 4 in the low three bits marks the end of a group. When this message is read as a
      // group, the loop stops there and leaves the closing tag to the caller.
      if ((tag & 7) == 4) {
        // Abort on any end group tag.
        return;
      }
      switch (tag) {
          default:
            // Any tag not matched below is stored in the unknown-field set rather than rejected,
            // and the set is created on first use. This includes a known field number arriving
            // with another wire type, such as field 1 as a varint (tag 8).
            _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, ref input);
            break;
          // Cases match the full tag, field number and wire type together, the same values
          // InternalWriteTo writes. For example, 10 is field 1 as a length-delimited string.
          case 10: {
            // The string is assigned through its property, so the setter's null check still runs
            // on every parsed value.
            AccountId = input.ReadString();
            break;
          }
          case 18: {
            AccountName = input.ReadString();
            break;
          }
          case 26: {
            Account = input.ReadString();
            break;
          }
          case 32: {
            // The raw integer is cast without checking it against the enum's named members, so
            // unnamed values are kept as they are and written back unchanged.
            Enabled = (global::T4Proto.V1.Common.AccountEnabled) input.ReadEnum();
            break;
          }
          case 40: {
            Deleted = input.ReadBool();
            break;
          }
          case 48: {
            MaxClipSize = input.ReadInt32();
            break;
          }
          case 56: {
            PreTradeDisabled = input.ReadBool();
            break;
          }
          case 64: {
            PositionRollover = input.ReadBool();
            break;
          }
          case 72: {
            PlRollover = input.ReadBool();
            break;
          }
          case 82: {
            FirmId = input.ReadString();
            break;
          }
          // Tag 89 is field 11 as fixed 64-bit, so exactly 8 bytes are consumed for the double.
          case 89: {
            MinBalance = input.ReadDouble();
            break;
          }
          case 96: {
            MarginPc = input.ReadInt32();
            break;
          }
          case 105: {
            LossLimit = input.ReadDouble();
            break;
          }
          case 112: {
            LossLimitPc = input.ReadInt32();
            break;
          }
          case 120: {
            OvernightMarginPc = input.ReadInt32();
            break;
          }
          // From field 16 on, the case values exceed 127 because ReadTag returns the decoded
          // varint, not its bytes. The two bytes 128, 1 written for OrderRouting arrive here as
          // 128.
          case 128: {
            OrderRouting = input.ReadBool();
            break;
          }
          case 138: {
            ActiveTimeStart = input.ReadString();
            break;
          }
          case 146: {
            ActiveTimeStop = input.ReadString();
            break;
          }
          case 152: {
            WarningThresholdPl = input.ReadInt32();
            break;
          }
          case 160: {
            WarningThresholdLossLimit = input.ReadInt32();
            break;
          }
          case 168: {
            WarningThresholdMargin = input.ReadInt32();
            break;
          }
          case 178: {
            Firm = input.ReadString();
            break;
          }
          case 184: {
            Mode = (global::T4Proto.V1.Common.AccountMode) input.ReadEnum();
            break;
          }
          case 192: {
            MaxAccountPosition = input.ReadInt32();
            break;
          }
          case 201: {
            DayLossLimit = input.ReadDouble();
            break;
          }
          case 210: {
            DisplayName = input.ReadString();
            break;
          }
          case 216: {
            WideMarket = input.ReadInt32();
            break;
          }
          case 224: {
            UsePlForMargin = input.ReadBool();
            break;
          }
          case 232: {
            MarginType = (global::T4Proto.V1.Common.AccountMarginType) input.ReadEnum();
            break;
          }
          case 242: {
            RiskDetails = input.ReadString();
            break;
          }
          case 248: {
            PriceBanding = input.ReadInt32();
            break;
          }
          // 256 is field 32 as a varint, which appears on the wire as the bytes 128, 2.
          case 256: {
            DayLossLimitPc = input.ReadInt32();
            break;
          }
          case 264: {
            OptionsSettlement = input.ReadBool();
            break;
          }
          case 274: {
            GroupName = input.ReadString();
            break;
          }
          case 280: {
            UsePremiumForMargin = input.ReadBool();
            break;
          }
          // 289 is field 36 as fixed 64-bit, which appears on the wire as the bytes 161, 2, and
          // its value is read as 8 bytes.
          case 289: {
            WarningThresholdMinNetEquity = input.ReadDouble();
            break;
          }
        }
      }
    }

  }

  #endregion

}

#endregion Designer generated code

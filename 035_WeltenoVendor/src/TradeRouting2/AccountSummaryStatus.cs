// ****************************************
// This code was generated from proto files
// Please don't edit it manually!
// ****************************************
namespace TradeRouting2
{
    /// <summary>
    /// Maps the class to a protobuf message through protobuf-net. Each member's wire identity is
    /// its ProtoMember field number, not its name or declaration order, so renumbering a member
    /// breaks reading data that was written earlier.
    /// </summary>
    [ProtoBuf.ProtoContractAttribute()]
    public class AccountSummaryStatus : ProtoBuf.IExtensible
    {
        /// <summary>
        /// Holds fields read from the wire whose numbers match no member here, so a message that is
        /// read and then written again keeps them. GetExtensionObject creates this store only when
        /// createIfMissing is true; otherwise it can return null.
        /// </summary>
        private ProtoBuf.IExtension __pbn__extensionData;
        ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// Repeated field with no nullable backing or ShouldSerialize pair. Each element is written
        /// as its own uint, so an empty or null array puts nothing on the wire for field 1.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = "subscription_ids")]
        public uint[] SubscriptionIds { get; set; }

        /// <summary>
        /// The nullable backing separates "unset" from "false". The getter yields false in both
        /// cases, but ShouldSerializeIsSnapshot is true only after a set. For example, IsSnapshot =
        /// false causes field 2 to be written as false; ResetIsSnapshot then sets the backing to
        /// null, so the field is left out while the getter still reads false. Every nullable-backed
        /// field below follows this same pattern.
        /// </summary>
        private bool? __pbn__IsSnapshot;
        [global::ProtoBuf.ProtoMember(2, Name = "is_snapshot")]
        public bool IsSnapshot
        {
            get => __pbn__IsSnapshot ?? default;
            set => __pbn__IsSnapshot = value;
        }
        public bool ShouldSerializeIsSnapshot() => __pbn__IsSnapshot != null;
        public void ResetIsSnapshot() => __pbn__IsSnapshot = null;

        private int? __pbn__AccountId;
        /// <summary>
        /// ZigZag maps signed values to small unsigned ones before varint encoding, so negative ids
        /// stay short: 0 becomes 0, -1 becomes 1, 1 becomes 2, -2 becomes 3. Without it, any
        /// negative int would take ten bytes on the wire.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3, Name = "account_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int AccountId
        {
            get => __pbn__AccountId ?? default;
            set => __pbn__AccountId = value;
        }
        public bool ShouldSerializeAccountId() => __pbn__AccountId != null;
        public void ResetAccountId() => __pbn__AccountId = null;

        /// <summary>
        /// The getter turns null into "", so callers never see null. Assigning "" still makes
        /// ShouldSerializeCurrency true and writes an empty string for field 4. Assigning null does
        /// the same as ResetCurrency and leaves field 4 out.
        /// </summary>
        private string __pbn__Currency;
        [global::ProtoBuf.ProtoMember(4, Name = "currency")]
        [global::System.ComponentModel.DefaultValue("")]
        public string Currency
        {
            get => __pbn__Currency ?? "";
            set => __pbn__Currency = value;
        }
        public bool ShouldSerializeCurrency() => __pbn__Currency != null;
        public void ResetCurrency() => __pbn__Currency = null;

        [global::ProtoBuf.ProtoMember(5, Name = "cleared_fields")]
        public uint[] ClearedFields { get; set; }

        private bool? __pbn__Deleted;
        /// <summary>
        /// Field 31 is declared between 5 and 6, which changes nothing, because field numbers
        /// rather than member order fix the wire layout. Across the members here, the numbers 1 to
        /// 31 are each used exactly once, so a new member needs 32 or above.
        /// </summary>
        [global::ProtoBuf.ProtoMember(31, Name = "deleted")]
        public bool Deleted
        {
            get => __pbn__Deleted ?? default;
            set => __pbn__Deleted = value;
        }
        public bool ShouldSerializeDeleted() => __pbn__Deleted != null;
        public void ResetDeleted() => __pbn__Deleted = null;

        /// <summary>
        /// An unset double reads as 0, so a stored 0 and an absent field look the same through the
        /// property. ShouldSerializeTotalMargin is the only way to tell them apart after reading a
        /// message. Every double property below follows the same rule.
        /// </summary>
        private double? __pbn__TotalMargin;
        [global::ProtoBuf.ProtoMember(6, Name = "total_margin")]
        public double TotalMargin
        {
            get => __pbn__TotalMargin ?? default;
            set => __pbn__TotalMargin = value;
        }
        public bool ShouldSerializeTotalMargin() => __pbn__TotalMargin != null;
        public void ResetTotalMargin() => __pbn__TotalMargin = null;

        private double? __pbn__PositionMargin;
        [global::ProtoBuf.ProtoMember(7, Name = "position_margin")]
        public double PositionMargin
        {
            get => __pbn__PositionMargin ?? default;
            set => __pbn__PositionMargin = value;
        }
        public bool ShouldSerializePositionMargin() => __pbn__PositionMargin != null;
        public void ResetPositionMargin() => __pbn__PositionMargin = null;

        private double? __pbn__PurchasingPower;
        [global::ProtoBuf.ProtoMember(8, Name = "purchasing_power")]
        public double PurchasingPower
        {
            get => __pbn__PurchasingPower ?? default;
            set => __pbn__PurchasingPower = value;
        }
        public bool ShouldSerializePurchasingPower() => __pbn__PurchasingPower != null;
        public void ResetPurchasingPower() => __pbn__PurchasingPower = null;

        private double? __pbn__Ote;
        [global::ProtoBuf.ProtoMember(9, Name = "ote")]
        public double Ote
        {
            get => __pbn__Ote ?? default;
            set => __pbn__Ote = value;
        }
        public bool ShouldSerializeOte() => __pbn__Ote != null;
        public void ResetOte() => __pbn__Ote = null;

        private double? __pbn__Mvo;
        [global::ProtoBuf.ProtoMember(10, Name = "mvo")]
        public double Mvo
        {
            get => __pbn__Mvo ?? default;
            set => __pbn__Mvo = value;
        }
        public bool ShouldSerializeMvo() => __pbn__Mvo != null;
        public void ResetMvo() => __pbn__Mvo = null;

        private double? __pbn__Mvf;
        [global::ProtoBuf.ProtoMember(11, Name = "mvf")]
        public double Mvf
        {
            get => __pbn__Mvf ?? default;
            set => __pbn__Mvf = value;
        }
        public bool ShouldSerializeMvf() => __pbn__Mvf != null;
        public void ResetMvf() => __pbn__Mvf = null;

        private double? __pbn__MarginCredit;
        [global::ProtoBuf.ProtoMember(12, Name = "margin_credit")]
        public double MarginCredit
        {
            get => __pbn__MarginCredit ?? default;
            set => __pbn__MarginCredit = value;
        }
        public bool ShouldSerializeMarginCredit() => __pbn__MarginCredit != null;
        public void ResetMarginCredit() => __pbn__MarginCredit = null;

        private double? __pbn__CashExcess;
        [global::ProtoBuf.ProtoMember(13, Name = "cash_excess")]
        public double CashExcess
        {
            get => __pbn__CashExcess ?? default;
            set => __pbn__CashExcess = value;
        }
        public bool ShouldSerializeCashExcess() => __pbn__CashExcess != null;
        public void ResetCashExcess() => __pbn__CashExcess = null;

        private double? __pbn__CurrentBalance;
        /// <summary>
        /// Field 15 follows 13 here because 14 belongs to YesterdayCollateral, which is declared
        /// further down with that number.
        /// </summary>
        [global::ProtoBuf.ProtoMember(15, Name = "current_balance")]
        public double CurrentBalance
        {
            get => __pbn__CurrentBalance ?? default;
            set => __pbn__CurrentBalance = value;
        }
        public bool ShouldSerializeCurrentBalance() => __pbn__CurrentBalance != null;
        public void ResetCurrentBalance() => __pbn__CurrentBalance = null;

        private double? __pbn__ProfitLoss;
        [global::ProtoBuf.ProtoMember(16, Name = "profit_loss")]
        public double ProfitLoss
        {
            get => __pbn__ProfitLoss ?? default;
            set => __pbn__ProfitLoss = value;
        }
        public bool ShouldSerializeProfitLoss() => __pbn__ProfitLoss != null;
        public void ResetProfitLoss() => __pbn__ProfitLoss = null;

        private double? __pbn__UnrealizedProfitLoss;
        [global::ProtoBuf.ProtoMember(17, Name = "unrealized_profit_loss")]
        public double UnrealizedProfitLoss
        {
            get => __pbn__UnrealizedProfitLoss ?? default;
            set => __pbn__UnrealizedProfitLoss = value;
        }
        public bool ShouldSerializeUnrealizedProfitLoss() => __pbn__UnrealizedProfitLoss != null;
        public void ResetUnrealizedProfitLoss() => __pbn__UnrealizedProfitLoss = null;

        private double? __pbn__YesterdayBalance;
        [global::ProtoBuf.ProtoMember(18, Name = "yesterday_balance")]
        public double YesterdayBalance
        {
            get => __pbn__YesterdayBalance ?? default;
            set => __pbn__YesterdayBalance = value;
        }
        public bool ShouldSerializeYesterdayBalance() => __pbn__YesterdayBalance != null;
        public void ResetYesterdayBalance() => __pbn__YesterdayBalance = null;

        private double? __pbn__YesterdayOte;
        /// <summary>
        /// YesterdayOte and YesterdayMvo use 24 and 25, out of sequence with YesterdayBalance at
        /// 18. If members are reordered in source, these numbers must stay as they are.
        /// </summary>
        [global::ProtoBuf.ProtoMember(24, Name = "yesterday_ote")]
        public double YesterdayOte
        {
            get => __pbn__YesterdayOte ?? default;
            set => __pbn__YesterdayOte = value;
        }
        public bool ShouldSerializeYesterdayOte() => __pbn__YesterdayOte != null;
        public void ResetYesterdayOte() => __pbn__YesterdayOte = null;

        private double? __pbn__YesterdayMvo;
        [global::ProtoBuf.ProtoMember(25, Name = "yesterday_mvo")]
        public double YesterdayMvo
        {
            get => __pbn__YesterdayMvo ?? default;
            set => __pbn__YesterdayMvo = value;
        }
        public bool ShouldSerializeYesterdayMvo() => __pbn__YesterdayMvo != null;
        public void ResetYesterdayMvo() => __pbn__YesterdayMvo = null;

        private double? __pbn__YesterdayCollateral;
        /// <summary>
        /// Number 14 sits here, well after 15 through 18 above. Moving this member to fill the gap
        /// in declaration order would not change the wire format, but changing the number would.
        /// </summary>
        [global::ProtoBuf.ProtoMember(14, Name = "yesterday_collateral")]
        public double YesterdayCollateral
        {
            get => __pbn__YesterdayCollateral ?? default;
            set => __pbn__YesterdayCollateral = value;
        }
        public bool ShouldSerializeYesterdayCollateral() => __pbn__YesterdayCollateral != null;
        public void ResetYesterdayCollateral() => __pbn__YesterdayCollateral = null;

        private double? __pbn__NetChangePc;
        /// <summary>
        /// Field 26 follows the same presence rule as the other doubles. A 0 read back means
        /// nothing on its own until ShouldSerializeNetChangePc is checked.
        /// </summary>
        [global::ProtoBuf.ProtoMember(26, Name = "net_change_pc")]
        public double NetChangePc
        {
            get => __pbn__NetChangePc ?? default;
            set => __pbn__NetChangePc = value;
        }
        public bool ShouldSerializeNetChangePc() => __pbn__NetChangePc != null;
        public void ResetNetChangePc() => __pbn__NetChangePc = null;

        /// <summary>
        /// This property has no nullable backing field or ShouldSerialize pair, so whether it is
        /// written depends on protobuf-net's handling of the Quarevia.Decimal value itself.
        /// </summary>
        [global::ProtoBuf.ProtoMember(19, Name = "total_filled_qty")]
        public Quarevia.Decimal TotalFilledQty { get; set; }

        /// <summary>
        /// Unsigned counts are plain varints without ZigZag, so small counts take one byte. The
        /// getter reports 0 both when the field is unset and when it was set to 0;
        /// ShouldSerializeTotalFilledOrders separates the two.
        /// </summary>
        private uint? __pbn__TotalFilledOrders;
        [global::ProtoBuf.ProtoMember(20, Name = "total_filled_orders")]
        public uint TotalFilledOrders
        {
            get => __pbn__TotalFilledOrders ?? default;
            set => __pbn__TotalFilledOrders = value;
        }
        public bool ShouldSerializeTotalFilledOrders() => __pbn__TotalFilledOrders != null;
        public void ResetTotalFilledOrders() => __pbn__TotalFilledOrders = null;

        private uint? __pbn__TotalParkedOrders;
        /// <summary>
        /// Parked and working order counts take 28 and 29, and declaration order does not follow
        /// them. The same unset-versus-zero rule as TotalFilledOrders applies.
        /// </summary>
        [global::ProtoBuf.ProtoMember(28, Name = "total_parked_orders")]
        public uint TotalParkedOrders
        {
            get => __pbn__TotalParkedOrders ?? default;
            set => __pbn__TotalParkedOrders = value;
        }
        public bool ShouldSerializeTotalParkedOrders() => __pbn__TotalParkedOrders != null;
        public void ResetTotalParkedOrders() => __pbn__TotalParkedOrders = null;

        private uint? __pbn__TotalWorkingOrders;
        [global::ProtoBuf.ProtoMember(29, Name = "total_working_orders")]
        public uint TotalWorkingOrders
        {
            get => __pbn__TotalWorkingOrders ?? default;
            set => __pbn__TotalWorkingOrders = value;
        }
        public bool ShouldSerializeTotalWorkingOrders() => __pbn__TotalWorkingOrders != null;
        public void ResetTotalWorkingOrders() => __pbn__TotalWorkingOrders = null;

        /// <summary>
        /// Like TotalFilledQty, this property has no backing field and no Reset method. The only
        /// way to change it is to assign the property directly.
        /// </summary>
        [global::ProtoBuf.ProtoMember(21, Name = "long_open_positions_qty")]
        public Quarevia.Decimal LongOpenPositionsQty { get; set; }

        [global::ProtoBuf.ProtoMember(22, Name = "short_open_positions_qty")]
        public Quarevia.Decimal ShortOpenPositionsQty { get; set; }

        /// <summary>
        /// A getter value of 0 here does not by itself mean field 23 arrived. Only
        /// ShouldSerializeMinDaysTillPositionContractExpiration shows whether a value was read or
        /// set.
        /// </summary>
        private uint? __pbn__MinDaysTillPositionContractExpiration;
        [global::ProtoBuf.ProtoMember(23, Name = "min_days_till_position_contract_expiration")]
        public uint MinDaysTillPositionContractExpiration
        {
            get => __pbn__MinDaysTillPositionContractExpiration ?? default;
            set => __pbn__MinDaysTillPositionContractExpiration = value;
        }
        public bool ShouldSerializeMinDaysTillPositionContractExpiration() => __pbn__MinDaysTillPositionContractExpiration != null;
        public void ResetMinDaysTillPositionContractExpiration() => __pbn__MinDaysTillPositionContractExpiration = null;

        /// <summary>
        /// Field 27 is placed after 23 in source but keeps its own number on the wire.
        /// ResetPurchasingPowerLimit drops it from the next write.
        /// </summary>
        private double? __pbn__PurchasingPowerLimit;
        [global::ProtoBuf.ProtoMember(27, Name = "purchasing_power_limit")]
        public double PurchasingPowerLimit
        {
            get => __pbn__PurchasingPowerLimit ?? default;
            set => __pbn__PurchasingPowerLimit = value;
        }
        public bool ShouldSerializePurchasingPowerLimit() => __pbn__PurchasingPowerLimit != null;
        public void ResetPurchasingPowerLimit() => __pbn__PurchasingPowerLimit = null;

        /// <summary>
        /// OptionPremium takes 30 and Deleted takes 31, the highest numbers used in this message.
        /// </summary>
        private double? __pbn__OptionPremium;
        [global::ProtoBuf.ProtoMember(30, Name = "option_premium")]
        public double OptionPremium
        {
            get => __pbn__OptionPremium ?? default;
            set => __pbn__OptionPremium = value;
        }
        public bool ShouldSerializeOptionPremium() => __pbn__OptionPremium != null;
        public void ResetOptionPremium() => __pbn__OptionPremium = null;
    }
}

#pragma warning disable CS1591, CS0612, CS3021, IDE1006
namespace miriNex.ProtoFiles
{

    /// <summary>
    /// Position message. The required fields 1 to 4 are written unconditionally. Optional prices
    /// and amounts use nullable backing fields, so a missing stopLoss or takeProfit can be told
    /// apart from a price of 0.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class ProtoOAPosition : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [global::ProtoBuf.ProtoMember(1, IsRequired = true)]
        public long positionId { get; set; }

        /// <summary>
        /// Required, but a reference type with no initialiser, so a new instance holds null until
        /// it is assigned. It must be set before serializing.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, IsRequired = true)]
        public ProtoOATradeData tradeData { get; set; }

        /// <summary>
        /// Initialised to PositionStatusOpen, so a newly constructed position reports open until it
        /// is changed.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3, IsRequired = true)]
        public ProtoOAPositionStatus positionStatus { get; set; } = ProtoOAPositionStatus.PositionStatusOpen;

        [global::ProtoBuf.ProtoMember(4, IsRequired = true, Name = @"swap")]
        public long Swap { get; set; }

        private double? __pbn__Price;
        [global::ProtoBuf.ProtoMember(5, IsRequired = false, Name = @"price")]
        public double Price
        {
            get => __pbn__Price ?? default(double);
            set => __pbn__Price = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="Price"/> should be serialized.</summary>
        public bool ShouldSerializePrice() => __pbn__Price != null;
        /// <summary>Resets the value of <see cref="Price"/> to the default value.</summary>
        public void ResetPrice() => __pbn__Price = default;

        /// <summary>
        /// Absence of a stop loss is detected only through ShouldSerializestopLoss, because the
        /// getter returns 0.0 when unset.
        /// </summary>
        private double? __pbn__stopLoss;
        [global::ProtoBuf.ProtoMember(6, IsRequired = false)]
        public double stopLoss
        {
            get => __pbn__stopLoss ?? default(double);
            set => __pbn__stopLoss = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="stopLoss"/> should be serialized.</summary>
        public bool ShouldSerializestopLoss() => __pbn__stopLoss != null;
        /// <summary>Resets the value of <see cref="stopLoss"/> to the default value.</summary>
        public void ResetstopLoss() => __pbn__stopLoss = default;

        private double? __pbn__takeProfit;
        [global::ProtoBuf.ProtoMember(7, IsRequired = false)]
        public double takeProfit
        {
            get => __pbn__takeProfit ?? default(double);
            set => __pbn__takeProfit = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="takeProfit"/> should be serialized.</summary>
        public bool ShouldSerializetakeProfit() => __pbn__takeProfit != null;
        /// <summary>Resets the value of <see cref="takeProfit"/> to the default value.</summary>
        public void ResettakeProfit() => __pbn__takeProfit = default;

        private long? __pbn__utcLastUpdateTimestamp;
        [global::ProtoBuf.ProtoMember(8, IsRequired = false)]
        public long utcLastUpdateTimestamp
        {
            get => __pbn__utcLastUpdateTimestamp ?? default(long);
            set => __pbn__utcLastUpdateTimestamp = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="utcLastUpdateTimestamp"/> should be serialized.</summary>
        public bool ShouldSerializeutcLastUpdateTimestamp() => __pbn__utcLastUpdateTimestamp != null;
        /// <summary>Resets the value of <see cref="utcLastUpdateTimestamp"/> to the default value.</summary>
        public void ResetutcLastUpdateTimestamp() => __pbn__utcLastUpdateTimestamp = default;

        private long? __pbn__Commission;
        [global::ProtoBuf.ProtoMember(9, IsRequired = false, Name = @"commission")]
        public long Commission
        {
            get => __pbn__Commission ?? default(long);
            set => __pbn__Commission = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="Commission"/> should be serialized.</summary>
        public bool ShouldSerializeCommission() => __pbn__Commission != null;
        /// <summary>Resets the value of <see cref="Commission"/> to the default value.</summary>
        public void ResetCommission() => __pbn__Commission = default;

        private double? __pbn__marginRate;
        [global::ProtoBuf.ProtoMember(10, IsRequired = false)]
        public double marginRate
        {
            get => __pbn__marginRate ?? default(double);
            set => __pbn__marginRate = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="marginRate"/> should be serialized.</summary>
        public bool ShouldSerializemarginRate() => __pbn__marginRate != null;
        /// <summary>Resets the value of <see cref="marginRate"/> to the default value.</summary>
        public void ResetmarginRate() => __pbn__marginRate = default;

        private long? __pbn__mirroringCommission;
        [global::ProtoBuf.ProtoMember(11, IsRequired = false)]
        public long mirroringCommission
        {
            get => __pbn__mirroringCommission ?? default(long);
            set => __pbn__mirroringCommission = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="mirroringCommission"/> should be serialized.</summary>
        public bool ShouldSerializemirroringCommission() => __pbn__mirroringCommission != null;
        /// <summary>Resets the value of <see cref="mirroringCommission"/> to the default value.</summary>
        public void ResetmirroringCommission() => __pbn__mirroringCommission = default;

        private bool? __pbn__guaranteedStopLoss;
        [global::ProtoBuf.ProtoMember(12, IsRequired = false)]
        public bool guaranteedStopLoss
        {
            get => __pbn__guaranteedStopLoss ?? default(bool);
            set => __pbn__guaranteedStopLoss = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="guaranteedStopLoss"/> should be serialized.</summary>
        public bool ShouldSerializeguaranteedStopLoss() => __pbn__guaranteedStopLoss != null;
        /// <summary>Resets the value of <see cref="guaranteedStopLoss"/> to the default value.</summary>
        public void ResetguaranteedStopLoss() => __pbn__guaranteedStopLoss = default;

        /// <summary>
        /// Unsigned and scaled by moneyDigits, like the other money amounts here. When unset it
        /// reads as 0, which the getter alone cannot tell apart from no margin used.
        /// </summary>
        private ulong? __pbn__usedMargin;
        [global::ProtoBuf.ProtoMember(13, IsRequired = false)]
        public ulong usedMargin
        {
            get => __pbn__usedMargin ?? default(ulong);
            set => __pbn__usedMargin = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="usedMargin"/> should be serialized.</summary>
        public bool ShouldSerializeusedMargin() => __pbn__usedMargin != null;
        /// <summary>Resets the value of <see cref="usedMargin"/> to the default value.</summary>
        public void ResetusedMargin() => __pbn__usedMargin = default;

        /// <summary>
        /// An unset value reads as Trade. Keep the fallback and the DefaultValue attribute the
        /// same.
        /// </summary>
        private ProtoOAOrderTriggerMethod? __pbn__stopLossTriggerMethod;
        [global::ProtoBuf.ProtoMember(14, IsRequired = false), global::System.ComponentModel.DefaultValue(ProtoOAOrderTriggerMethod.Trade)]
        public ProtoOAOrderTriggerMethod stopLossTriggerMethod
        {
            get => __pbn__stopLossTriggerMethod ?? ProtoOAOrderTriggerMethod.Trade;
            set => __pbn__stopLossTriggerMethod = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="stopLossTriggerMethod"/> should be serialized.</summary>
        public bool ShouldSerializestopLossTriggerMethod() => __pbn__stopLossTriggerMethod != null;
        /// <summary>Resets the value of <see cref="stopLossTriggerMethod"/> to the default value.</summary>
        public void ResetstopLossTriggerMethod() => __pbn__stopLossTriggerMethod = default;

        /// <summary>
        /// Scale for Swap, Commission, mirroringCommission and usedMargin on this position. For
        /// example, a Commission of -250 with moneyDigits 2 means -2.50.
        /// </summary>
        private uint? __pbn__moneyDigits;
        [global::ProtoBuf.ProtoMember(15, IsRequired = false)]
        public uint moneyDigits
        {
            get => __pbn__moneyDigits ?? default(uint);
            set => __pbn__moneyDigits = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="moneyDigits"/> should be serialized.</summary>
        public bool ShouldSerializemoneyDigits() => __pbn__moneyDigits != null;
        /// <summary>Resets the value of <see cref="moneyDigits"/> to the default value.</summary>
        public void ResetmoneyDigits() => __pbn__moneyDigits = default;

        private bool? __pbn__trailingStopLoss;
        [global::ProtoBuf.ProtoMember(16, IsRequired = false)]
        public bool trailingStopLoss
        {
            get => __pbn__trailingStopLoss ?? default(bool);
            set => __pbn__trailingStopLoss = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="trailingStopLoss"/> should be serialized.</summary>
        public bool ShouldSerializetrailingStopLoss() => __pbn__trailingStopLoss != null;
        /// <summary>Resets the value of <see cref="trailingStopLoss"/> to the default value.</summary>
        public void ResettrailingStopLoss() => __pbn__trailingStopLoss = default;

    }

}

#pragma warning restore CS1591, CS0612, CS3021, IDE1006

#pragma warning disable CS1591, CS0612, CS3021, IDE1006
namespace miriNex.ProtoFiles
{

    /// <summary>
    /// Account message. Required fields (1, 2 and 8) are always written, and a received message is
    /// expected to carry them. Every optional field is backed by a nullable field, so "never set"
    /// stays distinct from "set to zero or false", and only set fields go on the wire.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class ProtoOATrader : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Holds fields with tag numbers this class does not declare, so a message read from a
        /// newer peer can be written back out without losing them.
        /// </summary>
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// The account id is plain, not nullable, so an unset id reads and writes as 0 with no way
        /// to tell it was missing.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, IsRequired = true)]
        public long ctidTraderAccountId { get; set; }

        /// <summary>
        /// The property is capitalised but keeps the lowercase wire name "balance". The wire format
        /// uses tag 2, so renaming the property does not change the encoding, but renaming the Name
        /// changes text or JSON forms.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name = @"balance")]
        public long Balance { get; set; }

        /// <summary>
        /// When unset, the getter returns 0, but ShouldSerialize stays false. Test
        /// ShouldSerializebalanceVersion before treating 0 as a real version.
        /// </summary>
        private long? __pbn__balanceVersion;
        [global::ProtoBuf.ProtoMember(3, IsRequired = false)]
        public long balanceVersion
        {
            // Reading never assigns the backing field, so a get alone never makes the field
            // serialize. Only the setter does that, even when it is given 0.
            get => __pbn__balanceVersion ?? default(long);
            set => __pbn__balanceVersion = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="balanceVersion"/> should be serialized.</summary>
        public bool ShouldSerializebalanceVersion() => __pbn__balanceVersion != null;
        /// <summary>Resets the value of <see cref="balanceVersion"/> to the default value.</summary>
        public void ResetbalanceVersion() => __pbn__balanceVersion = default;

        private long? __pbn__managerBonus;
        [global::ProtoBuf.ProtoMember(4, IsRequired = false)]
        public long managerBonus
        {
            get => __pbn__managerBonus ?? default(long);
            set => __pbn__managerBonus = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="managerBonus"/> should be serialized.</summary>
        public bool ShouldSerializemanagerBonus() => __pbn__managerBonus != null;
        /// <summary>Resets the value of <see cref="managerBonus"/> to the default value.</summary>
        public void ResetmanagerBonus() => __pbn__managerBonus = default;

        private long? __pbn__ibBonus;
        [global::ProtoBuf.ProtoMember(5, IsRequired = false)]
        public long ibBonus
        {
            get => __pbn__ibBonus ?? default(long);
            set => __pbn__ibBonus = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="ibBonus"/> should be serialized.</summary>
        public bool ShouldSerializeibBonus() => __pbn__ibBonus != null;
        /// <summary>Resets the value of <see cref="ibBonus"/> to the default value.</summary>
        public void ResetibBonus() => __pbn__ibBonus = default;

        private long? __pbn__nonWithdrawableBonus;
        [global::ProtoBuf.ProtoMember(6, IsRequired = false)]
        public long nonWithdrawableBonus
        {
            get => __pbn__nonWithdrawableBonus ?? default(long);
            set => __pbn__nonWithdrawableBonus = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="nonWithdrawableBonus"/> should be serialized.</summary>
        public bool ShouldSerializenonWithdrawableBonus() => __pbn__nonWithdrawableBonus != null;
        /// <summary>Resets the value of <see cref="nonWithdrawableBonus"/> to the default value.</summary>
        public void ResetnonWithdrawableBonus() => __pbn__nonWithdrawableBonus = default;

        /// <summary>
        /// An unset value reads as FullAccess rather than the enum's zero value. The DefaultValue
        /// attribute must name the same member as the getter's fallback, or the serializer and the
        /// getter will disagree on what "absent" means.
        /// </summary>
        private ProtoOAAccessRights? __pbn__accessRights;
        [global::ProtoBuf.ProtoMember(7, IsRequired = false), global::System.ComponentModel.DefaultValue(ProtoOAAccessRights.FullAccess)]
        public ProtoOAAccessRights accessRights
        {
            get => __pbn__accessRights ?? ProtoOAAccessRights.FullAccess;
            set => __pbn__accessRights = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="accessRights"/> should be serialized.</summary>
        public bool ShouldSerializeaccessRights() => __pbn__accessRights != null;
        /// <summary>Resets the value of <see cref="accessRights"/> to the default value.</summary>
        public void ResetaccessRights() => __pbn__accessRights = default;

        [global::ProtoBuf.ProtoMember(8, IsRequired = true)]
        public long depositAssetId { get; set; }

        private bool? __pbn__swapFree;
        [global::ProtoBuf.ProtoMember(9, IsRequired = false)]
        public bool swapFree
        {
            get => __pbn__swapFree ?? default(bool);
            set => __pbn__swapFree = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="swapFree"/> should be serialized.</summary>
        public bool ShouldSerializeswapFree() => __pbn__swapFree != null;
        /// <summary>Resets the value of <see cref="swapFree"/> to the default value.</summary>
        public void ResetswapFree() => __pbn__swapFree = default;

        /// <summary>
        /// Going by the name, this holds the leverage times 100. For example, 10000 would mean
        /// 1:100. When unset it reads as 0, so check ShouldSerializeleverageInCents before dividing
        /// by it or showing it.
        /// </summary>
        private uint? __pbn__leverageInCents;
        [global::ProtoBuf.ProtoMember(10, IsRequired = false)]
        public uint leverageInCents
        {
            get => __pbn__leverageInCents ?? default(uint);
            set => __pbn__leverageInCents = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="leverageInCents"/> should be serialized.</summary>
        public bool ShouldSerializeleverageInCents() => __pbn__leverageInCents != null;
        /// <summary>Resets the value of <see cref="leverageInCents"/> to the default value.</summary>
        public void ResetleverageInCents() => __pbn__leverageInCents = default;

        /// <summary>
        /// An unset value falls back to Max. Keep the getter's fallback and the DefaultValue
        /// attribute the same when editing.
        /// </summary>
        private ProtoOATotalMarginCalculationType? __pbn__totalMarginCalculationType;
        [global::ProtoBuf.ProtoMember(11, IsRequired = false), global::System.ComponentModel.DefaultValue(ProtoOATotalMarginCalculationType.Max)]
        public ProtoOATotalMarginCalculationType totalMarginCalculationType
        {
            get => __pbn__totalMarginCalculationType ?? ProtoOATotalMarginCalculationType.Max;
            set => __pbn__totalMarginCalculationType = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="totalMarginCalculationType"/> should be serialized.</summary>
        public bool ShouldSerializetotalMarginCalculationType() => __pbn__totalMarginCalculationType != null;
        /// <summary>Resets the value of <see cref="totalMarginCalculationType"/> to the default value.</summary>
        public void ResettotalMarginCalculationType() => __pbn__totalMarginCalculationType = default;

        private uint? __pbn__maxLeverage;
        [global::ProtoBuf.ProtoMember(12, IsRequired = false)]
        public uint maxLeverage
        {
            get => __pbn__maxLeverage ?? default(uint);
            set => __pbn__maxLeverage = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="maxLeverage"/> should be serialized.</summary>
        public bool ShouldSerializemaxLeverage() => __pbn__maxLeverage != null;
        /// <summary>Resets the value of <see cref="maxLeverage"/> to the default value.</summary>
        public void ResetmaxLeverage() => __pbn__maxLeverage = default;

        /// <summary>
        /// Marked Obsolete. The CS0612 suppression at the top of the file keeps the serializer's
        /// own references to it from producing warnings. The tag 13 stays reserved so that older
        /// peers still decode correctly.
        /// </summary>
        private bool? __pbn__frenchRisk;
        [global::System.Obsolete]
        [global::ProtoBuf.ProtoMember(13, IsRequired = false)]
        public bool frenchRisk
        {
            get => __pbn__frenchRisk ?? default(bool);
            set => __pbn__frenchRisk = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="frenchRisk"/> should be serialized.</summary>
        public bool ShouldSerializefrenchRisk() => __pbn__frenchRisk != null;
        /// <summary>Resets the value of <see cref="frenchRisk"/> to the default value.</summary>
        public void ResetfrenchRisk() => __pbn__frenchRisk = default;

        private long? __pbn__traderLogin;
        [global::ProtoBuf.ProtoMember(14, IsRequired = false)]
        public long traderLogin
        {
            get => __pbn__traderLogin ?? default(long);
            set => __pbn__traderLogin = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="traderLogin"/> should be serialized.</summary>
        public bool ShouldSerializetraderLogin() => __pbn__traderLogin != null;
        /// <summary>Resets the value of <see cref="traderLogin"/> to the default value.</summary>
        public void ResettraderLogin() => __pbn__traderLogin = default;

        /// <summary>
        /// An unset value reads as Hedged, so a message without the field cannot be told apart from
        /// an explicit Hedged by the getter alone. Use ShouldSerializeaccountType for that.
        /// </summary>
        private ProtoOAAccountType? __pbn__accountType;
        [global::ProtoBuf.ProtoMember(15, IsRequired = false), global::System.ComponentModel.DefaultValue(ProtoOAAccountType.Hedged)]
        public ProtoOAAccountType accountType
        {
            get => __pbn__accountType ?? ProtoOAAccountType.Hedged;
            set => __pbn__accountType = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="accountType"/> should be serialized.</summary>
        public bool ShouldSerializeaccountType() => __pbn__accountType != null;
        /// <summary>Resets the value of <see cref="accountType"/> to the default value.</summary>
        public void ResetaccountType() => __pbn__accountType = default;

        /// <summary>
        /// The string getter returns "" in place of null, but assigning null clears the field and
        /// stops it being serialized. Assigning "" keeps the field present, so it is written as an
        /// empty string.
        /// </summary>
        private string __pbn__brokerName;
        [global::ProtoBuf.ProtoMember(16, IsRequired = false), global::System.ComponentModel.DefaultValue("")]
        public string brokerName
        {
            get => __pbn__brokerName ?? "";
            set => __pbn__brokerName = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="brokerName"/> should be serialized.</summary>
        public bool ShouldSerializebrokerName() => __pbn__brokerName != null;
        /// <summary>Resets the value of <see cref="brokerName"/> to the default value.</summary>
        public void ResetbrokerName() => __pbn__brokerName = default;

        /// <summary>
        /// A raw long with no unit conversion; the value is passed through as received.
        /// </summary>
        private long? __pbn__registrationTimestamp;
        [global::ProtoBuf.ProtoMember(17, IsRequired = false)]
        public long registrationTimestamp
        {
            get => __pbn__registrationTimestamp ?? default(long);
            set => __pbn__registrationTimestamp = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="registrationTimestamp"/> should be serialized.</summary>
        public bool ShouldSerializeregistrationTimestamp() => __pbn__registrationTimestamp != null;
        /// <summary>Resets the value of <see cref="registrationTimestamp"/> to the default value.</summary>
        public void ResetregistrationTimestamp() => __pbn__registrationTimestamp = default;

        private bool? __pbn__isLimitedRisk;
        [global::ProtoBuf.ProtoMember(18, IsRequired = false)]
        public bool isLimitedRisk
        {
            get => __pbn__isLimitedRisk ?? default(bool);
            set => __pbn__isLimitedRisk = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="isLimitedRisk"/> should be serialized.</summary>
        public bool ShouldSerializeisLimitedRisk() => __pbn__isLimitedRisk != null;
        /// <summary>Resets the value of <see cref="isLimitedRisk"/> to the default value.</summary>
        public void ResetisLimitedRisk() => __pbn__isLimitedRisk = default;

        /// <summary>
        /// Only meaningful together with isLimitedRisk, which defaults to false. An unset value
        /// reads as AccordingToLeverage.
        /// </summary>
        private ProtoOALimitedRiskMarginCalculationStrategy? __pbn__limitedRiskMarginCalculationStrategy;
        [global::ProtoBuf.ProtoMember(19, IsRequired = false), global::System.ComponentModel.DefaultValue(ProtoOALimitedRiskMarginCalculationStrategy.AccordingToLeverage)]
        public ProtoOALimitedRiskMarginCalculationStrategy limitedRiskMarginCalculationStrategy
        {
            get => __pbn__limitedRiskMarginCalculationStrategy ?? ProtoOALimitedRiskMarginCalculationStrategy.AccordingToLeverage;
            set => __pbn__limitedRiskMarginCalculationStrategy = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="limitedRiskMarginCalculationStrategy"/> should be serialized.</summary>
        public bool ShouldSerializelimitedRiskMarginCalculationStrategy() => __pbn__limitedRiskMarginCalculationStrategy != null;
        /// <summary>Resets the value of <see cref="limitedRiskMarginCalculationStrategy"/> to the default value.</summary>
        public void ResetlimitedRiskMarginCalculationStrategy() => __pbn__limitedRiskMarginCalculationStrategy = default;

        /// <summary>
        /// The number of decimal places for the account's money fields; Balance and the bonuses are
        /// scaled integers. For example, a Balance of 123456 with moneyDigits 2 means 1234.56. An
        /// unset value reads as 0, meaning no scaling.
        /// </summary>
        private uint? __pbn__moneyDigits;
        [global::ProtoBuf.ProtoMember(20, IsRequired = false)]
        public uint moneyDigits
        {
            get => __pbn__moneyDigits ?? default(uint);
            set => __pbn__moneyDigits = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="moneyDigits"/> should be serialized.</summary>
        public bool ShouldSerializemoneyDigits() => __pbn__moneyDigits != null;
        /// <summary>Resets the value of <see cref="moneyDigits"/> to the default value.</summary>
        public void ResetmoneyDigits() => __pbn__moneyDigits = default;

        private bool? __pbn__fairStopOut;
        [global::ProtoBuf.ProtoMember(21, IsRequired = false)]
        public bool fairStopOut
        {
            get => __pbn__fairStopOut ?? default(bool);
            set => __pbn__fairStopOut = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="fairStopOut"/> should be serialized.</summary>
        public bool ShouldSerializefairStopOut() => __pbn__fairStopOut != null;
        /// <summary>Resets the value of <see cref="fairStopOut"/> to the default value.</summary>
        public void ResetfairStopOut() => __pbn__fairStopOut = default;

        /// <summary>
        /// An unset value reads as MostMarginUsedFirst. Keep the fallback and the DefaultValue
        /// attribute in step.
        /// </summary>
        private ProtoOAStopOutStrategy? __pbn__stopOutStrategy;
        [global::ProtoBuf.ProtoMember(22, IsRequired = false), global::System.ComponentModel.DefaultValue(ProtoOAStopOutStrategy.MostMarginUsedFirst)]
        public ProtoOAStopOutStrategy stopOutStrategy
        {
            get => __pbn__stopOutStrategy ?? ProtoOAStopOutStrategy.MostMarginUsedFirst;
            set => __pbn__stopOutStrategy = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="stopOutStrategy"/> should be serialized.</summary>
        public bool ShouldSerializestopOutStrategy() => __pbn__stopOutStrategy != null;
        /// <summary>Resets the value of <see cref="stopOutStrategy"/> to the default value.</summary>
        public void ResetstopOutStrategy() => __pbn__stopOutStrategy = default;

    }

}

#pragma warning restore CS1591, CS0612, CS3021, IDE1006

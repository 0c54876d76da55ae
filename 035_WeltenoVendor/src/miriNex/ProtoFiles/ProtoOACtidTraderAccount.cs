/*
 * Describes one trader account as a protobuf-net message. The account id is always written, while
 * the other fields sit in nullable backing values whose presence decides, through the
 * ShouldSerialize methods, whether they are written. An absent field reads as false, 0 or an empty
 * string. A caller that must know whether a value arrived should check ShouldSerialize rather than
 * compare with the default.
 */
using System.ComponentModel;
using ProtoBuf;

namespace miriNex.ProtoFiles
{
    [ProtoContract()]
    public class ProtoOACtidTraderAccount : IExtensible
    {
        private IExtension __pbn__extensionData;

        IExtension IExtensible.GetExtensionObject(bool createIfMissing)
            => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// Required, so it is written even when 0.
        /// </summary>
        [ProtoMember(1, IsRequired = true)]
        public ulong ctidTraderAccountId { get; set; }

        private bool? __pbn__isLive;

        [ProtoMember(2, IsRequired = false)]
        public bool isLive
        {
            // Absent reads as false, which cannot be told apart from an explicit false without
            // ShouldSerializeisLive.
            get { return __pbn__isLive ?? default(bool); }
            set { __pbn__isLive = value; }
        }

        public bool ShouldSerializeisLive() => __pbn__isLive != null;

        public void ResetisLive() => __pbn__isLive = null;

        private long? __pbn__traderLogin;

        [ProtoMember(3, IsRequired = false)]
        public long traderLogin
        {
            get { return __pbn__traderLogin ?? default(long); }
            set { __pbn__traderLogin = value; }
        }

        public bool ShouldSerializetraderLogin() => __pbn__traderLogin != null;

        public void ResettraderLogin() => __pbn__traderLogin = null;

        private long? __pbn__lastClosingDealTimestamp;

        /// <summary>
        /// Without IsRequired, protobuf-net treats the member as optional, so tags 4 and 5 behave
        /// like tags 2 and 3.
        /// </summary>
        [ProtoMember(4)]
        public long lastClosingDealTimestamp
        {
            get { return __pbn__lastClosingDealTimestamp ?? default(long); }
            set { __pbn__lastClosingDealTimestamp = value; }
        }

        public bool ShouldSerializelastClosingDealTimestamp() => __pbn__lastClosingDealTimestamp != null;

        public void ResetlastClosingDealTimestamp() => __pbn__lastClosingDealTimestamp = null;

        private long? __pbn__lastBalanceUpdateTimestamp;

        [ProtoMember(5)]
        public long lastBalanceUpdateTimestamp
        {
            get { return __pbn__lastBalanceUpdateTimestamp ?? default(long); }
            set { __pbn__lastBalanceUpdateTimestamp = value; }
        }

        public bool ShouldSerializelastBalanceUpdateTimestamp() => __pbn__lastBalanceUpdateTimestamp != null;

        public void ResetlastBalanceUpdateTimestamp() => __pbn__lastBalanceUpdateTimestamp = null;

        private string __pbn__brokerTitleShort;

        [ProtoMember(6, IsRequired = false)]
        [DefaultValue("")]
        public string brokerTitleShort
        {
            // Returns an empty string when unset; assigning null through the setter clears
            // presence again.
            get { return __pbn__brokerTitleShort ?? ""; }
            set { __pbn__brokerTitleShort = value; }
        }

        public bool ShouldSerializebrokerTitleShort() => __pbn__brokerTitleShort != null;

        public void ResetbrokerTitleShort() => __pbn__brokerTitleShort = null;
    }
}

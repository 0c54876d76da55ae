/*
 * Data contract for one symbol's bar series: its equity info, lookup key and symbol string, the
 * adjusted and unadjusted flags, the start and end of the range, an entitlement string and the
 * bars themselves.
 */
using SelmeRen.API.Extensions;
using SelmeRen.API.Models.Lookup;
using System;
using System.Runtime.Serialization;

namespace SelmeRen.API.Models.History
{
    [DataContract]
    public class SelmeRenIntervalsItem
    {
        [DataMember(Name = "equityinfo")]
        public SelmeRenEquityInfo EquityInfo { get; set; }
        [DataMember(Name = "unadjusted")]
        public bool Unadjusted { get; set; }
        [DataMember(Name = "adjusted")]
        public bool Adjusted { get; set; }
        [DataMember(Name = "start")]
        public DateTime Start { get; set; }
        [DataMember(Name = "end")]
        public DateTime End { get; set; }
        [DataMember(Name = "entitlement")]
        public string Entitlement { get; set; }
        [DataMember(Name = "interval")]
        public SelmeRenInterval[] Intervals { get; set; }
        /// <summary>
        /// Alias of Intervals, so the interval and eoddata keys fill one array; when both are
        /// present, the one applied last replaces the other.
        /// </summary>
        [DataMember(Name = "eoddata")]
        public SelmeRenInterval[] History { get { return Intervals; } set { Intervals = value; } }
        [DataMember(Name = "key")]
        public SelmeRenLookupItemKey Key { get; set; }
        [DataMember(Name = "symbolstring")]
        public string SymbolString { get; set; }
    }
}

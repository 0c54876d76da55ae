/*
 * Result that holds per-symbol bar series and the symbol count, built on SelmeRenResult.
 */
using System.Runtime.Serialization;

namespace SelmeRen.API.Models.History
{
    [DataContract]
    public class SelmeRenIntervalsResult : SelmeRenResult
    {
        [DataMember(Name = "intraday")]
        public SelmeRenIntervalsItem[] Intervals { get; set; }
        /// <summary>
        /// Alias, so the intraday and history keys fill the same Intervals array.
        /// </summary>
        [DataMember(Name = "history")]
        public SelmeRenIntervalsItem[] History { get { return Intervals; } set { Intervals = value; } }
        [DataMember(Name = "symbolcount")]
        public int SymbolsCount { get; set; }
    }
}

/*
 * Data contract for one bar of history: start time, open, high, low, close, share volume and trade
 * count.
 */
using System;
using System.Runtime.Serialization;
using SelmeRen.API.Extensions;

namespace SelmeRen.API.Models.History
{
    [DataContract]
    public class SelmeRenInterval
    {
        [DataMember(Name = "startdatetime")]
        public DateTime DateTime { get; set; }
        /// <summary>
        /// Alias of DateTime, so either startdatetime or date in a payload fills the same value; if
        /// both arrive, the one applied last wins.
        /// </summary>
        [DataMember(Name = "date")]
        public DateTime Date { get { return DateTime; } set { DateTime = value; } }
        [DataMember(Name = "open")]
        public double Open { get; set; }
        [DataMember(Name = "high")]
        public double High { get; set; }
        [DataMember(Name = "low")]
        public double Low { get; set; }
        [DataMember(Name = "close")]
        public double Close { get; set; }
        [DataMember(Name = "sharevolume")]
        public double ShareVolume { get; set; }
        [DataMember(Name = "totaltrades")]
        public int TotalTrades { get; set; }

    }
}

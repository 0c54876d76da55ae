/*
 * Maps a futures account snapshot from JSON. It holds balances and margins as doubles, the total
 * as a string, mode flags, and a nested history block whose fields all stay strings. Two derived
 * ids come from the currency: one through GateIOHelper.NormalizedCurrency, one by lowercasing.
 */
using System;

namespace GateIOVendor.API.REST.Models
{
    class GateIOTradingAccount
    {
        [Newtonsoft.Json.JsonProperty("user")]
        public int UserId { get; set; }
        [Newtonsoft.Json.JsonProperty("currency")]
        public string Asset { get; set; }
        /// <summary>
        /// Unlike the other amounts, the total is kept as an unparsed string, so callers must parse
        /// it themselves.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("total")]
        public string Total { get; set; }
        /// <summary>
        /// These doubles are not nullable, so a missing field leaves 0, which cannot be told apart
        /// from a real zero.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("unrealised_pnl")]
        public double UnrealisedPNL { get; set; }
        [Newtonsoft.Json.JsonProperty("position_margin")]
        public double PositionMargin { get; set; }
        [Newtonsoft.Json.JsonProperty("order_margin")]
        public double OrderMargin { get; set; }
        [Newtonsoft.Json.JsonProperty("available")]
        public double AvailableBalance { get; set; }
        [Newtonsoft.Json.JsonProperty("point")]
        public double PointAmount { get; set; }
        [Newtonsoft.Json.JsonProperty("bonus")]
        public double PerpetualContractBonus { get; set; }
        /// <summary>
        /// A missing in_dual_mode field leaves this false.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("in_dual_mode")]
        public bool InDualMode { get; set; }
        [Newtonsoft.Json.JsonProperty("enable_evolved_classic")]
        public bool EnableEvolvedClassic { get; set; }
        [Newtonsoft.Json.JsonProperty("history")]
        public GateIOFuturesAccountHistory History { get; set; }

        public string GateIOAccountId => GateIOHelper.NormalizedCurrency(Asset);
        /// <summary>
        /// If the JSON has no currency field, Asset stays null and this throws
        /// NullReferenceException.
        /// </summary>
        public string NormalizedAsset => Asset.ToLower();
    }

    /// <summary>
    /// This class is public while the account class is internal; every field is kept as a raw
    /// string.
    /// </summary>
    public class GateIOFuturesAccountHistory
    {
        [Newtonsoft.Json.JsonProperty("dnw")]
        public string DNW { get; set; }
        [Newtonsoft.Json.JsonProperty("pnl")]
        public string PNL { get; set; }
        [Newtonsoft.Json.JsonProperty("fee")]
        public string Fee { get; set; }
        [Newtonsoft.Json.JsonProperty("refr")]
        public string REFR { get; set; }
        [Newtonsoft.Json.JsonProperty("fund")]
        public string FUND { get; set; }
        [Newtonsoft.Json.JsonProperty("point_dnw")]
        public string PointDNW { get; set; }
        [Newtonsoft.Json.JsonProperty("point_fee")]
        public string PointFee { get; set; }
        [Newtonsoft.Json.JsonProperty("point_refr")]
        public string PointREFR { get; set; }
        [Newtonsoft.Json.JsonProperty("bonus_dnw")]
        public string BonusDNW { get; set; }
        [Newtonsoft.Json.JsonProperty("bonus_offset")]
        public string BonusOffset { get; set; }
    }
}

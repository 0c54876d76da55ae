/*
 * Data contract for one historical trade: its time, trade id, price, volume and the exchange, read
 * from the hyphenated key trade-exchange. ToString joins the time, price, volume and exchange with
 * " | " and leaves out TradeId.
 */
using SelmeRen.API.Extensions;
using System;
using System.Runtime.Serialization;

namespace SelmeRen.API.Models.History
{
    [DataContract]
    public class SelmeRenHistoricalTrade
    {
        [DataMember(Name = "datetime")]
        public DateTime DateTime { get; set; }

        [DataMember(Name = "tradeid")]
        public long TradeId { get; set; }
        
        [DataMember(Name = "price")]
        public double Price { get; set; }

        [DataMember(Name = "volume")]
        public double Volume { get; set; }

        [DataMember(Name = "trade-exchange")]
        public string TradeExchange { get; set; }

        public override string ToString() { return $"{DateTime} | {Price} | {Volume} | {TradeExchange}"; }
    }
}

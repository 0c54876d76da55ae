using System.Runtime.Serialization;

namespace SoldeZa.API.Models.Trading
{
    /// <summary>
    /// An order as the exchange reports it (replies of the trading API, orderStatus on the stream).
    /// An order exchanges selling currency for buying currency.
    /// </summary>
    [DataContract]
    public class SoldeZaOrder
    {
        [DataMember(Name = "orderId")]
        public string OrderId { get; set; }

        /// <summary>"market", "limit", ...</summary>
        [DataMember(Name = "type")]
        public string Type { get; set; }

        [DataMember(Name = "platform")]
        public string Platform { get; set; }

        [DataMember(Name = "buyingCurrency")]
        public string BuyingCurrency { get; set; }

        [DataMember(Name = "sellingCurrency")]
        public string SellingCurrency { get; set; }

        [DataMember(Name = "buyingQty")]
        public double? BuyingQuantity { get; set; }

        [DataMember(Name = "sellingQty")]
        public double? SellingQuantity { get; set; }

        [DataMember(Name = "boughtQty")]
        public double? BoughtQuantity { get; set; }

        [DataMember(Name = "soldQty")]
        public double? SoldQuantity { get; set; }

        [DataMember(Name = "closedQty")]
        public double? ClosedQuantity { get; set; }

        /// <summary>Unix milliseconds; null while the order is open.</summary>
        [DataMember(Name = "closedTime")]
        public long? ClosedTime { get; set; }

        [DataMember(Name = "fills")]
        public SoldeZaFill[] Fills { get; set; }

        [DataMember(Name = "userData")]
        public SoldeZaUserData UserData { get; set; }
    }
}

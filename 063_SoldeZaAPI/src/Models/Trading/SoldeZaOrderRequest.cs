using System.Runtime.Serialization;

namespace SoldeZa.API.Models.Trading
{
    /// <summary>
    /// Order fields sent to place or modify an order (the same fields the order reports).
    /// </summary>
    [DataContract]
    public class SoldeZaOrderRequest
    {
        [DataMember(Name = "type")]
        public string Type { get; set; }

        [DataMember(Name = "buyingCurrency")]
        public string BuyingCurrency { get; set; }

        [DataMember(Name = "sellingCurrency")]
        public string SellingCurrency { get; set; }

        [DataMember(Name = "buyingQty")]
        public double? BuyingQuantity { get; set; }

        [DataMember(Name = "sellingQty")]
        public double? SellingQuantity { get; set; }

        [DataMember(Name = "userData")]
        public SoldeZaUserData UserData { get; set; }
    }
}

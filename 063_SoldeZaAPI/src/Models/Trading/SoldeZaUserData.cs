using System.Runtime.Serialization;

namespace SoldeZa.API.Models.Trading
{
    /// <summary>
    /// Client data kept with an order: stop loss and take profit prices as text.
    /// </summary>
    [DataContract]
    public class SoldeZaUserData
    {
        [DataMember(Name = "SL")]
        public string StopLoss { get; set; }

        [DataMember(Name = "TP")]
        public string TakeProfit { get; set; }
    }
}

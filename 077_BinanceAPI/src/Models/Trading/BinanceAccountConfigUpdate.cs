/*
 * Maps an account configuration update's "fs" string and "ac" leverage object onto two nullable
 * properties by data-contract name.
 */
using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading
{
    [DataContract]
    public class BinanceAccountConfigUpdate
    {
        [DataMember(Name = "fs")]
        public string? EventsRoute { get; set; }

        [DataMember(Name = "ac")]
        public BinanceSymbolLeverage? SymbolLeverage { get; set; }
    }
}

/*
 * Holds the double fraction passed with a position id to ClosePositionAsync.
 */
using System.Runtime.Serialization;

namespace SoldeZa.API.Models.Trading
{
    [DataContract]
    public class SoldeZaClosePositionRequest
    {
        [DataMember(Name = "fraction")]
        public double Fraction { get; set; }
    }
}

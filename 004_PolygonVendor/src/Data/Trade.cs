/*
 * Holds a trade's price, size, exchange and four condition values, each under its own key, on top
 * of LastTick's timestamp.
 */
using System.Runtime.Serialization;

namespace PolygonVendor.Data
{
    [DataContract]
    internal class Trade : LastTick
    {

        [DataMember(Name = "price")]
        public double Price { get; set; }
        [DataMember(Name = "size")]
        public double Size { get; set; }
        [DataMember(Name = "exchange")]
        public int Exchange { get; set; }

        /// <summary>
        /// Conditions arrive as four separate double fields here, not as an int array as in
        /// PolygonTradeTick.
        /// </summary>
        [DataMember(Name = "cond1")]
        public double Cond1 { get; set; }

        [DataMember(Name = "cond2")]
        public double Cond2 { get; set; }

        [DataMember(Name = "cond3")]
        public double Cond3 { get; set; }

        [DataMember(Name = "cond4")]
        public double Cond4 { get; set; }
    }
}

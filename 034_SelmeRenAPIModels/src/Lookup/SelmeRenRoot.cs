/*
 * Data contract for a root's symbol, exchange, long name and short name.
 */
using System.Runtime.Serialization;
using SelmeRen.API.Extensions;

namespace SelmeRen.API.Models.Lookup
{
    [DataContract]
    public class SelmeRenRoot
    {
        [DataMember(Name = "symbol")]
        public string Symbol { get; set; }
        [DataMember(Name = "longname")]
        public string LongName { get; set; }
        [DataMember(Name = "exchange")]
        public string Exchange { get; set; }
        [DataMember(Name = "shortname")]
        public string ShortName { get; set; }

        /// <summary>
        /// Returns ShortName alone, which stays null if nothing set it.
        /// </summary>
        public override string ToString()
        {
            return ShortName;
        }
    }
}

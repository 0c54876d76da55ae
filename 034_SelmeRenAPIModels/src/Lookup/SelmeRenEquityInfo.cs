using System.Runtime.Serialization;
using SelmeRen.API.Extensions;

namespace SelmeRen.API.Models.Lookup
{
    /// <summary>
    /// Instrument names and type; the type compares against the SelmeRenInstrumentType strings.
    /// </summary>
    [DataContract]
    public class SelmeRenEquityInfo
    {
        [DataMember(Name = "instrumenttype")]
        public string InstrumentType { get; set; }
        [DataMember(Name = "longname")]
        public string LongName { get; set; }
        [DataMember(Name = "shortname")]
        public string ShortName { get; set; }

    }
}

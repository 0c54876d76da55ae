/*
 * Holds a service fault as a code and a text, read from faultcode and faultstring.
 */
using System.Runtime.Serialization;

namespace SelmeRen.API.Models
{
    [DataContract]
    public class SelmeRenError
    {
        [DataMember(Name = "faultcode")]
        public string Code { get; set; }

        [DataMember(Name = "faultstring")]
        public string Text { get; set; }
    }
}

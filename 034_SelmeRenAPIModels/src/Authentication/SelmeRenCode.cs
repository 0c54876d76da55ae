/*
 * Value and name pair, read from the keys value and name, that the authentication reply carries as
 * its code.
 */
using System.Runtime.Serialization;

namespace SelmeRen.API.Models.Authentication
{
    [DataContract]
    public class SelmeRenCode
    {
        [DataMember(Name = "value")]
        public int Value { get; set; }

        [DataMember(Name = "name")]
        public string Name { get; set; }
    }
}

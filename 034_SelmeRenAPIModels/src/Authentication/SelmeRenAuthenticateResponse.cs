/*
 * Data contract for the authentication reply: a structured code, a message, a status string and a
 * sid string, each read from its lowercase JSON key.
 */
using System.Runtime.Serialization;

namespace SelmeRen.API.Models.Authentication
{
    [DataContract]
    public class SelmeRenAuthenticateResponse
    {
        [DataMember(Name = "code")]
        public SelmeRenCode Code { get; set; }
        [DataMember(Name = "message")]
        public string Message { get; set; }
        [DataMember(Name = "sid")]
        public string Sid { get; set; }
        [DataMember(Name = "status")]
        public string Status { get; set; }
    }
}

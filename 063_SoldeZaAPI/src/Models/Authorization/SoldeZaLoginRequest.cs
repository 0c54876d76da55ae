using System.Runtime.Serialization;

namespace SoldeZa.API.Models.Authorization
{
    /// <summary>
    /// Credentials sent to log in.
    /// </summary>
    [DataContract]
    public class SoldeZaLoginRequest
    {
        [DataMember(Name = "username")]
        public string Username { get; set; }

        [DataMember(Name = "password")]
        public string Password { get; set; }
    }
}

using System.Runtime.Serialization;

namespace SoldeZa.API.Models.Authorization
{
    /// <summary>
    /// Reply of a login: the JWT that later requests carry (SoldeZaClient.JwtToken).
    /// </summary>
    [DataContract]
    public class SoldeZaAuthorizationResult
    {
        [DataMember(Name = "token")]
        public string Token { get; set; }
    }
}

/*
 * Credential data contract read from the keys wmId, username and password, which can be turned
 * into the streamer's EnduserCredentials by passing Wmid, Username and Password in that order.
 */
using System.Runtime.Serialization;
using SelmeRen.Streamer.Client.Auth;

namespace SelmeRen.API.Models.Authentication
{
    [DataContract]
    public class SelmeRenCredentials
    {
        [DataMember(Name = "wmId")]
        public string Wmid { get; set; }
        [DataMember(Name = "username")]
        public string Username { get; set; }
        [DataMember(Name = "password")]
        public string Password { get; set; }

        public EnduserCredentials ToEndUserCredentials()
        {
            return new EnduserCredentials(Wmid, Username, Password);
        }

        /// <summary>
        /// Prints Wmid and username as they are, but always prints *** in place of the password.
        /// </summary>
        public override string ToString() { return $"Wmid = {Wmid}; username = {Username}; password = ***"; }
    }
}

/*
 * Holds the token or error from an OAuth sign-in; the DataMember names fix its serialized field
 * names.
 */
using System.Runtime.Serialization;

namespace OAuthConnector
{
    [DataContract]
    public class OAuthResult
    {
        [DataMember(Name = "accessToken")]
        public string AccessToken { get; set; }
        [DataMember(Name = "refreshToken")]
        public string RefreshToken { get; set; }
        [DataMember(Name = "expiresIn")]
        public long ExpiresIn { get; set; }
        [DataMember(Name = "errorCode")]
        public string Error { get; set; }


        /// <summary>
        /// True once either a token or an error is set; CanCloseBrowser has no DataMember, so it is
        /// not serialized.
        /// </summary>
        public bool ResultExists => !string.IsNullOrEmpty(this.AccessToken) || !string.IsNullOrEmpty(this.Error);
        public bool CanCloseBrowser { get; set; }
    }
}

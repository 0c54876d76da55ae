/*
 * Response carrying a token string together with the shared success and error fields.
 */
using System.Reflection;

namespace ProjectXVendor.API.REST.Responses
{
    [Obfuscation(Exclude = true)]
    class ProjectXRestResponseAuthToken : ProjectXRestResponseBase
    {
        public string Token
        {
            get;
            set;
        }
    }
}

/*
 * Response to a ping, carrying the returned pong text along with the shared status fields.
 */
using System.Reflection;

namespace ProjectXVendor.API.REST.Responses
{
    [Obfuscation(Exclude = true)]
    class ProjectXRestResponsePing : ProjectXRestResponseBase
    {
        public string Pong
        {
            get;
            set;
        }
    }
}

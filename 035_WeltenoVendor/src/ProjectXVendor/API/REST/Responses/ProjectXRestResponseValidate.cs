/*
 * Response to validation, carrying a replacement token string with the shared status fields.
 */
using System.Reflection;

namespace ProjectXVendor.API.REST.Responses
{
    [Obfuscation(Exclude = true)]
    class ProjectXRestResponseValidate : ProjectXRestResponseBase
    {
        public string NewToken
        {
            get;
            set;
        }
    }
}

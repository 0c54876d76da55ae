/*
 * Supplies the success flag, error code and error message that every response type here extends.
 * The properties have no JSON attributes, so they bind by Newtonsoft's case-insensitive name
 * matching.
 */
using System.Reflection;

namespace ProjectXVendor.API.REST.Responses
{
    [Obfuscation(Exclude = true)]
    class ProjectXRestResponseBase
    {
        public bool Success
        {
            get;
            set;
        }

        public int ErrorCode
        {
            get;
            set;
        }

        public object ErrorMessage
        {
            get;
            set;
        }
    }
}

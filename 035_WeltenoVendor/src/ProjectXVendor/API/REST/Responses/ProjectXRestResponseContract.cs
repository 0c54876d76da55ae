/*
 * Response carrying a single contract, unlike the array in the contracts response.
 */
using System.Reflection;
using ProjectXVendor.API.REST.Models;

namespace ProjectXVendor.API.REST.Responses
{
    [Obfuscation(Exclude = true)]
    class ProjectXRestResponseContract : ProjectXRestResponseBase
    {
        public ProjectXContract Contract
        {
            get;
            set;
        }
    }
}

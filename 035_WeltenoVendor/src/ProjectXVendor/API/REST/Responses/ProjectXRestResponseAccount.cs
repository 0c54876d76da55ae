/*
 * Response holding an accounts array on top of the shared success and error fields.
 */
using System.Reflection;
using ProjectXVendor.API.REST.Models;

namespace ProjectXVendor.API.REST.Responses
{
    [Obfuscation(Exclude = true)]
    class ProjectXRestResponseAccount : ProjectXRestResponseBase
    {
        public ProjectXAccount[] Accounts
        {
            get;
            set;
        }
    }
}

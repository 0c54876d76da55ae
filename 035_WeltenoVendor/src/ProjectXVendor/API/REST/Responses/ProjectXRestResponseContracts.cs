/*
 * Response carrying an array of contracts along with the shared success flag, error code and
 * message.
 */
using System.Reflection;
using ProjectXVendor.API.REST.Models;

namespace ProjectXVendor.API.REST.Responses
{
    [Obfuscation(Exclude = true)]
    class ProjectXRestResponseContracts : ProjectXRestResponseBase
    {
        public ProjectXContract[] Contracts
        {
            get;
            set;
        }
    }
}

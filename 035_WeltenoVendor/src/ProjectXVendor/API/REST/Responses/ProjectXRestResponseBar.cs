/*
 * Response carrying an array of bars on top of the shared success and error fields.
 */
using System.Reflection;
using ProjectXVendor.API.REST.Models;

namespace ProjectXVendor.API.REST.Responses
{
    [Obfuscation(Exclude = true)]
    class ProjectXRestResponseBar : ProjectXRestResponseBase
    {
        public ProjectXBar[] Bars
        {
            get;
            set;
        }
    }
}

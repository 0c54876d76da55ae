/*
 * Response carrying an array of positions together with the shared success flag, error code and
 * message.
 */
using System.Reflection;
using ProjectXVendor.API.REST.Models;

namespace ProjectXVendor.API.REST.Responses
{
    [Obfuscation(Exclude = true)]
    class ProjectXRestResponsePositions : ProjectXRestResponseBase
    {
        public ProjectXPosition[] Positions
        {
            get;
            set;
        }
    }
}

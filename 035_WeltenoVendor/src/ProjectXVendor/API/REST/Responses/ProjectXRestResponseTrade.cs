/*
 * Response carrying an array of trades on top of the shared success flag, error code and message.
 */
using System.Reflection;
using ProjectXVendor.API.REST.Models;

namespace ProjectXVendor.API.REST.Responses
{
    [Obfuscation(Exclude = true)]
    class ProjectXRestResponseTrade : ProjectXRestResponseBase
    {
        public ProjectXTrade[] Trades
        {
            get;
            set;
        }
    }
}

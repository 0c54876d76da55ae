/*
 * Response to order placement. OrderId is nullable and stays null when the reply has none.
 */
using System.Reflection;

namespace ProjectXVendor.API.REST.Responses
{
    [Obfuscation(Exclude = true)]
    class ProjectXRestResponsePlaceOrder : ProjectXRestResponseBase
    {
        public long? OrderId
        {
            get;
            set;
        }
    }
}

/*
 * Response carrying its orders in a public field rather than a property, plus the shared status
 * fields.
 */
using System.Reflection;
using ProjectXVendor.API.REST.Models;

namespace ProjectXVendor.API.REST.Responses
{
    [Obfuscation(Exclude = true)]
    class ProjectXRestResponseOrders : ProjectXRestResponseBase
    {
        public ProjectXOrder[] Orders;
    }
}

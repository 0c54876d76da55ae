/*
 * Declares an order model class that has no members.
 */
namespace GateIOVendor.API.REST.Models
{
    class GateIOOrder {
    }
}

/*
 * Generic envelope that pairs a message with a typed Data payload, bound by property name since no
 * attributes are set.
 */
using Newtonsoft.Json;

namespace GateIOVendor.API.REST.Models
{
    class GateIOResponse<T>
    {
        public string Message { get; set; }

        public T Data { get; set; }
    }
}

/*
 * One price level of an order book. It has no JSON attributes, and the book models read arrays of
 * it through GateIOOrderBookLevelItemConverter.
 */
using GateIOVendor.API.REST.Models;
using Newtonsoft.Json;

#pragma warning disable IDE1006 // 命名样式
namespace GateIOVendor.API.REST.Models
{
    [System.Reflection.Obfuscation(Exclude = true)]
    internal struct GateIOOrderBookLevelItem
    {
        public double Price { get; set; }
        public double Size { get; set; }
    }
}
#pragma warning restore IDE1006 // 命名样式

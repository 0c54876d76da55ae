/*
 * Enumerates five account kinds; each EnumMember value gives the lowercase text used by
 * serializers that honor that attribute.
 */
using System.Runtime.Serialization;
namespace KuCoinVendor.Internal
{
    internal enum AccountKind
    {
        [EnumMember(Value = "main")]
        Main = 0,
        [EnumMember(Value = "trade")]
        Trade = 1,
        [EnumMember(Value = "margin")]
        Margin = 2,
        [EnumMember(Value = "pool")]
        Pool = 3,
        [EnumMember(Value = "isolated")]
        Isolated = 4,
    }
}

/*
 * Defines an internal enum of instrument kinds numbered without gaps from Unknown at 0 to Any at
 * 11.
 */
using System.Reflection;

namespace LorneRix.API.REST.Models;

#region enums
[Obfuscation(Exclude = true)]
enum ValvatixSymbolType
{
    Unknown = 0,
    Option = 1,
    OptionCall = 2,
    OptionPut = 3,
    Stock = 4,
    Future = 5,
    Index = 6,
    Synthetic = 7,
    BinaryOption = 8,
    UDS = 9,
    FXSpot = 10,
    Any = 11,
}
#endregion

/*
 * Declares one contract that returns a cross price as a double for two currency strings.
 */
using System.Reflection;
using TradingPlatform.BusinessLayer;
namespace TradingEmulator.CrosssRates
{
    [Obfuscation(Exclude = true, ApplyToMembers = true)]
    interface IGetCrossPrice
    {
        double GetCrossPrice(string cur1, string cur2);
    }
}

/*
 * Comparison operators for a condition: four ordering tests, equal and not equal, and contains and
 * not contains.
 */
using System.Reflection;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    [Obfuscation(ApplyToMembers = true, Exclude = true)]
    public enum ComparingSymbols
    {
        Less,
        LessOrEqual,
        More,
        MoreOrEqual,
        Equal,
        NotEqual,
        Contains,
        NotContains
    }
}

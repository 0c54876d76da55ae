/*
 * Translates a few known names to their replacement spellings through a fixed lookup table, and
 * returns any name not in the table unchanged.
 */
using System.Collections.Generic;

namespace LorneRixClient;

internal class NameAliasMapper
{
    private static readonly Dictionary<string, string> aliases = new Dictionary<string, string>
    {
        { "Sigma", "Tradeware" },
        { "Market IQ", "Market-IQ" },
        { "One Click Trader", "One Click Trader PRO" },
        { "Shift+CTRL+Z", "Shift+Ctrl+Z" },
        { "Ctrl + Q", "Ctrl+Q" }
    };

    internal string GetName(string name)
    {
        // The lookup is exact and case-sensitive, so "ctrl + q" is returned as is.
        if (!aliases.TryGetValue(name, out var value))
        {
            return name;
        }
        return value;
    }
}

using System;
using System.Collections.Generic;
using BellaVio.API;
using 낭;

// Hangul names that the part's files use namespace-qualified (so an alias can't stand for them): each is the
// part's own clear-named class or interface under its obfuscated name, joined here by deriving from it.

namespace 넌
{
    /// <summary>An option of a chain (the part's OptionSymbol).</summary>
    internal class 넌냀 : BellaVio.API.Symbols.OptionSymbol, 낭.낭냒 { }
}

namespace 낭
{
    /// <summary>A security definition (the part's SymbolDefinition).</summary>
    internal class 낭넃 : BellaVio.Data.SymbolDefinition, 낭낕 { }

    /// <summary>Underlier and group of an option (the part's IUnderlierInfo).</summary>
    internal interface 낭낕 : global::BellaVio.Contracts.IUnderlierInfo { }

    /// <summary>An option's symbol info (the part's IOptionSymbolInfo).</summary>
    internal interface 낭냒 : global::BellaVio.Contracts.IOptionSymbolInfo, 낭낕 { }

    /// <summary>A number as the order requests send it (invariant culture, shortest round-trip form); absent under any
    /// plain name, written from the requests that call it.</summary>
    internal static class RequestNumberFormat
    {
        internal static string Format(double value) => value.ToString("R", System.Globalization.CultureInfo.InvariantCulture);
    }
}

namespace BellaVio.Contracts
{
    /// <summary>A quote/statistics update of the market-data stream (the part's ValratecMarketPriceModel).</summary>
    internal class 낭낫 : global::BellaVio.Models.ValratecMarketPriceModel, IQuote { }
}

namespace BellaVio.API.Contracts
{
    /// <summary>A symbol definition's identity (the part's ISymbolInfo).</summary>
    internal interface ISymbolDefinition : global::BellaVio.Contracts.ISymbolInfo { }

    /// <summary>An option definition (the part's IOptionSymbolInfo).</summary>
    internal interface IOptionDefinition : global::BellaVio.Contracts.IOptionSymbolInfo { }

    /// <summary>A derivative's underlier (the part's IUnderlierInfo).</summary>
    internal interface IDerivativeDefinition : global::BellaVio.Contracts.IUnderlierInfo { }
}

namespace 낒
{
    /// <summary>
    /// The exchanges and their futures groups that GetSymbols lists. The table's data is not in the repository; it
    /// starts empty and is filled by whoever runs the vendor.
    /// </summary>
    internal static class ExchangeGroups
    {
        internal static IDictionary<string, string[]> FuturesGroups = new Dictionary<string, string[]>();
    }
}

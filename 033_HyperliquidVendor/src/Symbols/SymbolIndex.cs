namespace HyperliquidVendor.Symbols;

using System;
using System.Collections.Generic;
using System.Linq;
using HyperliquidVendor.API.REST.Responses;
using HyperliquidVendor.Models;
using HyperliquidVendor.Resources;

/// <summary>
/// Container for Hyperliquid symbol indices.
/// </summary>
internal class SymbolIndex : ISymbolIndex
{
    /// <summary>
    /// The index offset applied to spot instruments.
    /// </summary>
    private const int CATEGORY_PERPETUAL_BASE_INDEX = 10000;
    
    /// <summary>
    /// Based from 1-5 significant figures.
    /// </summary>
    private const int MAX_SIGNIFICANT_FIGURES = 5;
    
    /// <summary>
    /// The collection of symbols.
    /// </summary>
    private readonly Dictionary<string, SymbolInfo> Symbols;

    /// <summary>
    /// The collection of asset entries on the Hyperliquid exchange.
    /// </summary>
    private readonly Dictionary<string, CurrencyInfo> Currencies;

    /// <summary>
    /// Constructor.
    /// </summary>
    public SymbolIndex()
    {
        // Create the dictionary of instances for spot instruments.
        this.Symbols = new Dictionary<string, SymbolInfo>();

        // Create the dictionary for currencies within spot instruments.
        this.Currencies = new Dictionary<string, CurrencyInfo>();
    }

    /// <summary>
    /// Builds a dictionary of instances from a meta spot response.
    /// </summary>
    /// <param name="response">The response from the endpoint.</param>
    public void Build(HyperliquidSpotMetaResponse response)
    {
        // Build a lookup for token-global-index
        Dictionary<int, HyperliquidSpotToken> tokenLookup =
            new Dictionary<int, HyperliquidSpotToken>();
        
        // Build out the assets
        foreach (HyperliquidSpotToken item in response.Tokens)
        {
            // Add to lookup.
            tokenLookup.TryAdd(item.Index, item);
            
            // Add to currency lookup.
            this.Currencies.TryAdd(item.Name,
                new CurrencyInfo(item.Name,
                    item.Name));
        }

        // Build out the pairs.
        for (int i = 0; i < response.Pairs.Length; i++)
        {
            HyperliquidSpotPair pair = response.Pairs[i];
            
            // Only two-token pairs (product, quote) can be mapped, so others are skipped.
            if (pair.Tokens.Length != 2)
            {
                continue;
            }

            // Pairs that refer to a token missing from Tokens are dropped rather than built with
            // an empty asset name.
            if (!tokenLookup.TryGetValue(pair.Tokens[0], out HyperliquidSpotToken tokenProduct))
            {
                continue;
            }

            if (!tokenLookup.TryGetValue(pair.Tokens[1], out HyperliquidSpotToken tokenQuotting))
            {
                continue;
            }

            // MarketData must hold an entry at pair.Index, because it is looked up by pair index,
            // not by loop position; a shorter array throws here.
            HyperliquidSpotSymbolsMarketData marketInfo = response.MarketData[pair.Index];

            // Spot Index is pair.Index plus 10000, so spot and perpetual indices stay apart as
            // long as there are fewer than 10000 perpetuals. Tick size comes from the current mid
            // price, so it is an estimate taken when the index is built.
            SymbolInfo spotSymbol = new SymbolInfo()
            {
                Id = pair.Name,
                Name = pair.Name,
                Index = pair.Index + CATEGORY_PERPETUAL_BASE_INDEX,
                SymbolType = HyperliquidSymbolType.Spot,
                ProductAsset = tokenProduct.Name,
                QuottingAsset = tokenQuotting.Name,
                SzDecimals = tokenProduct.Decimals,
                TickSize = this.CalculateTickSize(marketInfo.MidPx),
                TerminalName = tokenProduct.Name + StringTable.PairSeparator() + tokenQuotting.Name
            };

            // AddSymbol keeps the first entry for an Id, so a later symbol with the same name is
            // ignored.
            this.AddSymbol(spotSymbol);
        }
    }

    /// <summary>
    /// Builds a dictionary of instances from a meta perp response.
    /// </summary>
    /// <param name="symbols">The instances.</param>
    /// <param name="marketdata">The market data.</param>
    public void Build(SymbolInfo[] symbols, HyperliquidPerpSymbolsMarketData[] marketdata)
    {
        for (int i = 0; i < symbols.Length; i++)
        {
            // Market data is matched by position, so marketdata must be at least as long as
            // symbols and in the same order.
            HyperliquidPerpSymbolsMarketData marketInfo = marketdata[i];
            SymbolInfo symbol = symbols[i];

            symbol.TickSize = this.CalculateTickSize(marketInfo.MidPx);

            // Add to currency lookup.
            this.Currencies.TryAdd(symbol.Name,
                new CurrencyInfo(symbol.Name,
                    symbol.Name));

            symbol.Id = symbol.Name;
            // Perpetual Index is the position in the response, unlike spot which is offset by
            // 10000.
            symbol.Index = i;
            symbol.TerminalName = symbol.Name + StringTable.PerpetualSuffix();
            symbol.ProductAsset = symbol.Name;
            symbol.QuottingAsset = StringTable.PerpetualQuoteAsset();
            symbol.SymbolType = HyperliquidSymbolType.Perpetual;
            
            // If spot pairs were built first, a perpetual whose name equals an existing Id is
            // silently skipped.
            this.AddSymbol(symbol);
        }
    }

    /// <summary>
    /// Add to the symbol index collections.
    /// </summary>
    /// <param name="item">The symbol to add.</param>
    private void AddSymbol(SymbolInfo item)
    {
        // Check for existing in lookup
        if (!this.Symbols.ContainsKey(item.Id))
        {
            // Add to lookup.
            this.Symbols.Add(item.Id, item);
        }
    }
    
    /// <summary>
    /// A list of currency information.
    /// </summary>
    public IList<CurrencyInfo> GetCurrencies()
    {
        // Return the collection of values.
        return this.Currencies.Values.ToList();
    }
    
    /// <summary>
    /// A list of symbol information.
    /// </summary>
    public IList<SymbolInfo> GetSymbols()
    {
        // Return the collection of values.
        return this.Symbols.Values.ToList();
    }

    /// <summary>
    /// A list of filtered symbol information.
    /// </summary>
    public IList<SymbolInfo> GetSymbols(string filter)
    {
        // Return the collection of values.
        return this.Symbols.Values.Where(i =>
            i.ProductAsset.Contains(filter, StringComparison.OrdinalIgnoreCase) ||
            i.QuottingAsset.Contains(filter, StringComparison.OrdinalIgnoreCase)).ToList();
    }

    /// <summary>
    /// A symbol by its Id value.
    /// </summary>
    /// <param name="id">The symbol Id.</param>
    /// <param name="symbol">The symbol instance.</param>
    public bool TryGetSymbol(string id, out SymbolInfo symbol)
    {
        // Return the collection of values.
        return this.Symbols.TryGetValue(id, out symbol);
    }
    
    /// <summary>
    /// Function to calculate the tick size approximation based on price
    /// </summary>
    /// <param name="midPrice">The string price to evaluate</param>
    /// <returns></returns>
    private double CalculateTickSize(string midPrice)
    {
        // Check for null/whitespace
        if (string.IsNullOrWhiteSpace(midPrice))
        {
            // A missing price gives tick 0, the same as a zero price.
            return 0;
        }

        // Leading zeros are dropped so they are not counted, e.g. "0.25" becomes ".25" with an
        // empty integer part.
        midPrice = midPrice.TrimStart('0');
        
        // Check for all 0 decimal string.
        if (midPrice == StringTable.Dot() || midPrice == StringTable.ZeroDecimal())
        {
            return 0;
        }
        
        // Split on the decimal ".".
        string[] parts = midPrice.Split('.');
        
        // Zeros after the point are not trimmed and count toward the five figures, e.g. ".001234"
        // counts 0,0,1,2,3 and gives 10^-5.
        string integerPart = parts[0];
        string fractionalPart = parts.Length > 1 ? parts[1] : StringTable.Dot();

        // Begin with zero count
        int totalSignificantDigits = 0;
        
        // We will count the number of fractional significant figures. As we do, we may remove
        // some digits to make it easier to see how many fractional digits we need to represent a number.
        int fractionalSignificantFigures = 0;

        // Count all digits in integer part
        foreach (char c in integerPart)
        {
            // Check series of digits as multiple ints
            if (!char.IsDigit(c))
            {
                continue;
            }
            
            totalSignificantDigits++;
            
            // Five integer digits already use every significant figure, e.g. "12345.6" returns 1
            // here.
            if (totalSignificantDigits < MAX_SIGNIFICANT_FIGURES)
            {
                continue;
            }
            
            // if we've reached our max value, this is as small a tick size as
            // hyperliquid supports.
            return 1;
        }

        // Now process the fractional part
        foreach (char c in fractionalPart)
        {
            if (!char.IsDigit(c))
            {
                continue;
            }
            
            totalSignificantDigits++;
            fractionalSignificantFigures++;

            // Stops at five figures in total, e.g. "123.45" counts 3 integer and 2 fractional
            // digits, so the tick is 0.01.
            if (totalSignificantDigits < MAX_SIGNIFICANT_FIGURES)
            {
                continue;
            }
            // Further fractional digits are ignored once five figures are reached, so "1.234567"
            // gives 10^-4.
            break;
        }

        // The price just means whole numbers.
        if (fractionalSignificantFigures <= 0)
        {
            // Every number is a multiple of 1, so the tick size is 1.
            // I.e. the abstract idea of a tick is not really relevant, tick size is not 0 because then
            // we'd never actually be able to show anything at this midPrice level.
            return 1; 
        }
        
        // Convention for tick size: tick = 10 ^ (-fractionalSignificantFigures)
        
        return Math.Pow(10, -fractionalSignificantFigures);
    }
}

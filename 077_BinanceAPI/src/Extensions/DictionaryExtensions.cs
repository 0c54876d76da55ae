/*
 * Joins each pair as key=value with & between, in enumeration order, without escaping; an empty
 * dictionary gives "".
 */
using System.Collections.Generic;
using System.Linq;

namespace BinanceAPI.Extensions;

public static class DictionaryExtensions
{
    public static string ToQueryString(this Dictionary<string, string> dictionary)
    {
        return string.Join("&", dictionary.Select(kvp => kvp.Key + "=" + kvp.Value));
    }
}

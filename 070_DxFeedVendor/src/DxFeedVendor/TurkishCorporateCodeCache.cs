/*
 * Declares an internal partial class whose public constructor takes no arguments and sets no
 * state.
 */
using TradingPlatform.BusinessLayer;
using System.Collections.Concurrent;
using System.Net.Http;
using System.Net.Http.Json;

namespace DxFeedVendor;

internal partial class TurkishCorporateCodeCache
{
    public TurkishCorporateCodeCache()
    {
    }
}

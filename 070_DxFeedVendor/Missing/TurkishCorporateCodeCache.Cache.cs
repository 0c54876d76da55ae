// Missing part of TurkishCorporateCodeCache: the shared table of broker codes to names that trades and tick history
// look buyers and sellers up in. Its loader is not in the repository, so the table starts empty and codes pass through
// unchanged. A null code (no buyer or seller) is not found, as the callers expect.
using System.Collections.Concurrent;

namespace DxFeedVendor;

internal partial class TurkishCorporateCodeCache
{
    public static TurkishCorporateCodeCache Cache { get; } = new TurkishCorporateCodeCache();

    private readonly ConcurrentDictionary<string, string> names = new();

    public bool TryGetValue(string code, out string name)
    {
        name = null;
        return code != null && names.TryGetValue(code, out name);
    }
}

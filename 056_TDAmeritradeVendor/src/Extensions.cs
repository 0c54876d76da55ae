namespace TDAmeritradeVendor;

/// <summary>
/// <see cref="String"/> Extensions class
/// </summary>
public static class Extensions
{
    /// <summary>
    /// Replace <i>space</i> to <i>_</i>, also Symbol <b>should</b> be Upper Case
    /// </summary>
    public static string CorrectExchange(this string source)
    {
        // Spaces become underscores and the result is upper-cased with the invariant culture, so
        // results do not depend on the current locale.
        return source.Replace(oldChar: ' ', newChar: '_').ToUpperInvariant();
    }
}

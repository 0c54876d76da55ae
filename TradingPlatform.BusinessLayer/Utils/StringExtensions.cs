namespace TradingPlatform.BusinessLayer;

public static partial class StringExtensions
{
    /// <summary>Whether the text is a path of a file (a rooted path with a file name), not a bare name or an address.</summary>
    public static bool IsFilePath(this string text)
    {
        if (string.IsNullOrWhiteSpace(text) || text.IndexOfAny(Path.GetInvalidPathChars()) >= 0)
            return false;
        if (Uri.TryCreate(text, UriKind.Absolute, out var uri) && !uri.IsFile)
            return false;
        return Path.IsPathRooted(text) && !string.IsNullOrEmpty(Path.GetFileName(text));
    }
}

namespace TradingPlatform.BusinessLayer;

public static partial class StringExtensions
{
    /// <summary>
    /// The text made usable as one part of a file path: characters a file name can't hold, the separators and '%' are
    /// written as %XX (their hex code), so two different texts never give the same name.
    /// </summary>
    public static string EncodeFilePathPart(this string text)
    {
        if (string.IsNullOrEmpty(text))
            return text;
        var invalid = new HashSet<char>(Path.GetInvalidFileNameChars()) { '%', '/', '\\', ':', '*', '?', '"', '<', '>', '|' };
        var result = new System.Text.StringBuilder(text.Length);
        foreach (var c in text)
        {
            if (invalid.Contains(c) || char.IsControl(c))
                result.Append('%').Append(((int)c).ToString("X2"));
            else
                result.Append(c);
        }
        return result.ToString();
    }
}

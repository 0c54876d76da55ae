/*
 * Gathers shared syndication values: version names, kinds of text content, and callbacks through
 * which callers supply their own date and URI parsing.
 */
namespace System.ServiceModel.Syndication
{
    public static class SyndicationVersions
    {
        public const string Atom10 = "Atom10";
        public const string Rss20 = "Rss20";
    }

    public enum TextSyndicationContentKind
    {
        Plaintext,
        Html,
        XHtml
    }

    /// <summary>
    /// Callbacks follow the TryParse pattern: return false when parsing fails, with the out value
    /// set.
    /// </summary>
    public delegate bool TryParseDateTimeCallback(XmlDateTimeData data, out DateTimeOffset dateTimeOffset);
    public delegate bool TryParseUriCallback(XmlUriData data, out Uri uri);
}

namespace TradingPlatform.PresentationLayer.Plugins.TextParsing
{
    /// <summary>
    /// A fragment of a parsed text (absent from the repository; written from StaticTextElement, its one subclass): its
    /// text and whether it may be scrolled or written.
    /// </summary>
    internal abstract class TextElement
    {
        public string Value { get; protected set; }

        public bool IsScrollable { get; protected set; }

        public bool IsWrittible { get; protected set; }
    }
}

/*
 * Pairs a start and end index for a span of text, with no check on their order.
 */
namespace TradingPlatform.PresentationLayer.Plugins.TextParsing
{
    internal struct TextRange
    {
        public int Start { get; set; }

        public int End { get; set; }

        public TextRange(int start, int end)
        {
            Start = start;
            End = end;
        }
    }
}

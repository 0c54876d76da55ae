/*
 * Represents fixed text within parsed text: the element is marked neither scrollable nor writable,
 * and its string form is its stored value.
 */
using TradingPlatform.PresentationLayer.Plugins.TextParsing;

namespace TradingPlatform.PresentationLayer.Plugins.TextParsing.Elements
{
    internal sealed class StaticTextElement : TextElement
    {
        public StaticTextElement(string value)
        {
            Value = value;
            IsScrollable = false;
            IsWrittible = false;
        }

        public override string ToString()
        {
            return Value;
        }
    }
}

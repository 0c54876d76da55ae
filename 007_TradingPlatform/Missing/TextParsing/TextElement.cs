// The text parser's fragment base TextElement, which StaticTextElement derives from, is src/_'s value item 난.ValueItem
// (its text, and whether it may be scrolled or written; also the base of src/_'s FormattedValueItem): the written class
// of the same members is gone.
global using TextElement = 난.ValueItem;

namespace 난
{
    /// <summary>The status of src/_'s FormattedValueItem (absent from the repository; the one member it names).</summary>
    internal enum 난낺
    {
        낒낤낡
    }
}

/*
 * Keeps the type Contain and a search text; the value constructor lowercases the text, and Clone
 * goes through it, so a clone's text is always lowercase.
 */
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public class SearchCondition : ConditionBase
    {
        public SearchCondition(string Value)
        {
            this.ConditionObject.value = Value.ToLower();
            this.type = TableConditionType.Contain;
        }

        public SearchCondition()
        {
            this.ConditionObject.value = Strings.All;
            this.type = TableConditionType.Contain;
        }

        public override object Clone()
        {
            return new SearchCondition(this.ConditionObject.value);
        }
    }
}

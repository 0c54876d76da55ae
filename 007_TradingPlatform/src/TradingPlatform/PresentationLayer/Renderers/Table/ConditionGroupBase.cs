/*
 * Groups conditions under an ID drawn from a static counter: the first group gets 0, the next 1.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public class ConditionGroupBase
    {
        private static int idCounter;

        public int GroupID = idCounter++;

        public List<ConditionBase> Conditions = [];
    }
}

/*
 * Writes a summary of the event-type filter into the bound HTML element: "All events" when every
 * menu item or none is checked, otherwise a checked/total count.
 */
using System.Linq;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.BusinessLayer;

namespace EventLogPanel
{
    class EventsFilterButtonViewController : FilterButtonViewController
    {
        public EventsFilterButtonViewController(IHtmlBindable bindedObject, string elementId) :
            base(bindedObject, elementId)
        {

        }

        public override void UpdateFilterStatus()
        {
            var total = filterMenu.Items.Count;
            var visible = filterMenu.Items.Where(c => c.IsChecked).Count();
           
            string status;
            // Zero checked counts as all, so an empty selection never reads "0/N"; for example, 3
            // of 7 checked gives "3/7 Event types".
            if (visible == total || visible == 0)
                status = loc._("All events");
            else
                status = string.Format(loc._("{0}/{1} Event types"), visible.ToString(), total.ToString());

            BindedObject.UpdateHtml(ValueId, HtmlAction.SetInnerHTML, status);
        }      
    }
}

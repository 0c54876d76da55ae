/*
 * Colors an order button by trade side: setting Side to Buy removes the sell CSS class and adds
 * the buy class, and any other side does the reverse, so after each set exactly one of the two
 * classes is applied by this setter.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace OrderEntryPanel.ViewControllers;

public class PlaceOrderButtonViewController : ButtonViewController
{
	private const string CLASS_BUY = "buyButton";
	private const string CLASS_SELL = "sellButton";

	[Bindable("side")]
	public Side Side
	{
		// The property is write-only; the side is not stored, only reflected in the element's
		// classes.
		set {
			if (value == Side.Buy)
			{
				this.BindedObject.UpdateHtml(this.MainElementId, HtmlAction.RemoveClass, PlaceOrderButtonViewController.CLASS_SELL);
				this.BindedObject.UpdateHtml(this.MainElementId, HtmlAction.AddClass, PlaceOrderButtonViewController.CLASS_BUY);
			}
			else
			{
				this.BindedObject.UpdateHtml(this.MainElementId, HtmlAction.RemoveClass, PlaceOrderButtonViewController.CLASS_BUY);
				this.BindedObject.UpdateHtml(this.MainElementId, HtmlAction.AddClass, PlaceOrderButtonViewController.CLASS_SELL);
			}
		}
	}
	
	public PlaceOrderButtonViewController(IHtmlBindable bindedObject, string elementId) :
		base(bindedObject, elementId)
	{
	}
}

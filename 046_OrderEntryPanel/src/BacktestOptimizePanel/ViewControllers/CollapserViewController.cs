/*
 * A base panel whose header click toggles a collapsed flag, which is shown in the page by adding
 * or removing the "active" class on the panel element.
 */
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace BacktestOptimizePanel.ViewControllers
{
	internal class CollapserViewController : ViewController
	{
		private bool collapsed = false;

		private readonly string headerId;

		protected override string MainElementId => this.ElementId;

		public CollapserViewController(IHtmlBindable bindedObject, string elementId)
			: base(bindedObject, elementId)
		{
			// The header element is expected at the panel id plus ":header", for example
			// "backtesting_environment:header".
			this.headerId = this.ElementId + ":header";
		}

		private bool Collapsed
		{
			get => this.collapsed;
			set
			{
				// Skips the HTML update when the state has not changed.
				if (this.collapsed == value)
					return;
				this.collapsed = value;
				BindedObject.UpdateHtml(ElementId, this.collapsed 
					? HtmlAction.ClassAdd 
					: HtmlAction.ClassRemove, 
					"active");
			}
		}

		protected override void SubscribeEvents()
		{
			base.SubscribeEvents();
			BindedObject.AddEventHandler(headerId, "onclick", OnMouseDown, true, "value");
		}

		protected override void UnsubscribeEvents()
		{
			base.UnsubscribeEvents();
			BindedObject.RemoveEventHandler(headerId, "onclick", OnMouseDown);
		}

		private void OnMouseDown(string elementId, object args)
		{
			Collapsed = !Collapsed;
		}

	}
}

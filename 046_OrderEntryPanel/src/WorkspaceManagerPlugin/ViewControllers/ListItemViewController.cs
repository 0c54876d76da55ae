/*
 * Wraps one clickable menu row in the bound HTML page. The Text setter pushes a changed value into
 * the row's label element, and a mouse-down on the value element raises Click. The SubscribeEvents
 * and UnsubscribeEvents overrides attach and detach that mouse-down handler.
 */
using System;
using TradingPlatform.PresentationLayer.Plugins;

namespace WorkspaceManagerPlugin.ViewControllers
{
	internal class ListItemViewController : global::TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewController
	{
		private string text;
		public string Text
		{
			get { return text; }
			set
			{
				// Equal values are skipped, so setting the same text twice sends only one HTML
				// update.
				if (text == value) return;

				text = value;
				BindedObject.UpdateHtml(LabelId, HtmlAction.SetInnerHtml, text);
			}
		}

		public event EventHandler Click;

		public ListItemViewController(IHtmlBindable bindedObject, string elementId) : base(bindedObject, elementId)
		{
		}

		protected override void SubscribeEvents()
		{
			// Click is raised on mouse-down rather than on a full click, so the action runs as
			// soon as the button is pressed.
			BindedObject.AddEventHandler(ValueId, "onmousedown", OnMouseDown, stopPropogation: true, "value");
		}

		protected override void UnsubscribeEvents()
		{
			BindedObject.RemoveEventHandler(ValueId, "onmousedown", OnMouseDown);
		}

		private void OnMouseDown(string elementId, object args)
		{
			Click?.Invoke(this, new EventArgs());
		}
	}
}

/*
 * Binds an HTML color swatch to a background color and value attribute, and raises Click with that
 * value attribute when the element is clicked.
 */
using System;
using TradingPlatform.PresentationLayer.Plugins;
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ColorPickerPlugin
{
	internal sealed class ColorViewController : ViewController
	{
		public ColorViewController(IHtmlBindable bindedObject, string elementId, Color? color = null)
			: base(bindedObject, elementId)
		{
			if (color != null)
			{
				// The swatch background is styled on a companion element whose id ends in ":back",
				// while the rgba string is stored in the element's value attribute for
				// OnMouseClick to read.
				this.BindedObject.UpdateHtml(this.ElementId + ":back", HtmlAction.SetStyle, ColorPickerPlugin.ToRGBA(color.Value));
				this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.Script, $"document.getElementById('{elementId}').setAttribute('value', '{ColorPickerPlugin.ToRGBA(color.Value)}')");
			}
			else
			{
				// With no color, only the background is set and the value attribute is left as it
				// was.
				this.BindedObject.UpdateHtml(this.ElementId + ":back", HtmlAction.SetStyle, "transparent");
			}
		}

		public event Action<string> Click;

		protected override void SubscribeEvents()
		{
			this.BindedObject.AddEventHandler(this.ElementId, HtmlElementEvent.OnClick, this.OnMouseClick, isFunctional: true, getValue: HtmlGetValueAction.OwnerValue);
		}

		protected override void UnsubscribeEvents()
		{
			this.BindedObject.RemoveEventHandler(this.ElementId, HtmlElementEvent.OnClick, this.OnMouseClick);
		}

		private void OnMouseClick(string elementId, object args)
		{
			// The value is read from the page when the click happens, so a later script change to
			// the attribute is what Click reports.
			var valueString = this.BindedObject.GetHtmlValue(elementId, HtmlGetValueAction.GetAttribute, "value").Result as string;
			this.Click?.Invoke(valueString);
		}
	}
}

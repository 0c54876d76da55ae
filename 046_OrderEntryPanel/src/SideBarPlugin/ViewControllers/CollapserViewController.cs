/*
 * Base for collapsible blocks: the Collapsed flag is mirrored to the "open" CSS class on the root
 * element, and a click on the header element toggles the flag and then raises ControllerClick.
 * Subclasses can move the click target to a child header by changing GroupHeaderId in their
 * constructor.
 */
using System;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace SideBarPlugin.ViewControllers
{
	/// <summary>
	/// Control with header - child elements may be collapsed/expanded by click on header
	/// </summary>
	internal class CollapserViewController : TemplateViewController
	{
		private const string STYLE_CSS_CLASS_OPEN = "open";

		/// <summary>
		/// Subclasses set the field directly to change state without an HTML update, as in the
		/// constructor.
		/// </summary>
		protected bool collapsed = false;
		/// <summary>
		/// Must keep the same value between subscribe and unsubscribe, since the handler is removed
		/// from whatever id it holds at that point.
		/// </summary>
		protected string GroupHeaderId;

		public event Action<CollapserViewController> ControllerClick;

		public virtual bool Collapsed
		{
			get
			{
				return collapsed;
			}
			set
			{
				collapsed = value;
				if (collapsed)
					BindedObject.UpdateHtml(ElementId, HtmlAction.Remove, STYLE_CSS_CLASS_OPEN);
				else
					BindedObject.UpdateHtml(ElementId, HtmlAction.Add, STYLE_CSS_CLASS_OPEN);
			}
		}

		internal CollapserViewController(IHtmlBindable bindedObject, string templateName, string parentId = null)
			: base(bindedObject, templateName, parentId)
		{
			GroupHeaderId = ElementId;
		}

		protected override void SubscribeEvents()
		{
			base.SubscribeEvents();
			BindedObject.AddEventHandler(GroupHeaderId, "onclick", OnHeaderClick, true, "value");
		}

		protected override void UnsubscribeEvents()
		{
			base.UnsubscribeEvents();
			BindedObject.RemoveEventHandler(GroupHeaderId, "onclick", OnHeaderClick);
		}

		private void OnHeaderClick(string elementId, object args)
		{
			// Toggles before raising the event, so handlers see the new state.
			Collapsed = !Collapsed;
			ControllerClick?.Invoke(this);
		}
	}
}

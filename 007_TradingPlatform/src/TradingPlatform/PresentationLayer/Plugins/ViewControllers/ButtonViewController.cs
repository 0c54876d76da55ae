/*
 * Drives a button element in a bound HTML view whose id is ElementId plus "text". DOM clicks
 * arrive through OnClickInternal, which can drop the second click of a double-click, flips Checked
 * in checkbox mode, and then raises Click and runs the bound command. Changes to Text, Checked,
 * Enabled and Visible are pushed back to that same element as inner HTML, as the "highlighted",
 * "disabled" and "hide" classes, and as the disabled attribute. SubscribeEvents and
 * UnsubscribeEvents must name the same methods, or the removals won't match the handlers that were
 * added.
 */
using System;
using System.Collections.Generic;
using System.Dynamic;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Extensions;
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;
public class ButtonViewController : ViewController
{
	private string text;
	private bool @checked;
	private ButtonViewControllerBehavior behavior;
	private EventHandler click;
	private EventHandler mouseEnter;
	private EventHandler mouseLeave;
	private readonly string buttonId;
	private bool skipMouseDoubleClick;
	[Bindable("text")]
	public string Text
	{
		get
		{
			return text;
		}
		set
		{
			// The DOM is written only when SetValue returns true. The text goes in as inner HTML
			// without encoding, unlike CheckBoxViewController's label.
			if (SetValue(ref text, value))
			{
				BindedObject.UpdateHtml(MainElementId, HtmlAction.SetInnerHtml, text);
			}
		}
	}
	[Bindable("checked")]
	public bool Checked
	{
		get
		{
			return @checked;
		}
		set
		{
			// The highlight is repainted only when SetValue returns true, so setting the same
			// value again sends nothing.
			if (SetValue(ref @checked, value))
			{
				OnChecked();
			}
		}
	}
	public ButtonViewControllerBehavior Behavior
	{
		get
		{
			return behavior;
		}
		set
		{
			behavior = value;
			// Switching into checkbox mode re-applies the highlight for the current Checked value.
			// Other modes leave the class as it was.
			if (Behavior == ButtonViewControllerBehavior.Checkbox)
			{
				OnChecked();
			}
		}
	}
	public event EventHandler Click
	{
		add
		{
			// Subscribes without a lock: it combines the handler into a snapshot of the field and
			// swaps the result in only if the field still holds that snapshot. Otherwise it
			// retries, so a concurrent add or remove isn't overwritten. MouseEnter and MouseLeave
			// use the same loop.
			EventHandler eventHandler = click;
			EventHandler eventHandler2;
			do
			{
				eventHandler2 = eventHandler;
				EventHandler value2 = (EventHandler)Delegate.Combine(eventHandler2, value);
				eventHandler = System.Threading.Interlocked.CompareExchange(ref click, value2, eventHandler2);
			}
			while (eventHandler != eventHandler2);
		}
		remove
		{
			EventHandler eventHandler = click;
			EventHandler eventHandler2;
			do
			{
				eventHandler2 = eventHandler;
				EventHandler value2 = (EventHandler)Delegate.Remove(eventHandler2, value);
				eventHandler = System.Threading.Interlocked.CompareExchange(ref click, value2, eventHandler2);
			}
			while (eventHandler != eventHandler2);
		}
	}
	public event EventHandler MouseEnter
	{
		add
		{
			EventHandler eventHandler = mouseEnter;
			EventHandler eventHandler2;
			do
			{
				eventHandler2 = eventHandler;
				EventHandler value2 = (EventHandler)Delegate.Combine(eventHandler2, value);
				eventHandler = System.Threading.Interlocked.CompareExchange(ref mouseEnter, value2, eventHandler2);
			}
			while (eventHandler != eventHandler2);
		}
		remove
		{
			EventHandler eventHandler = mouseEnter;
			EventHandler eventHandler2;
			do
			{
				eventHandler2 = eventHandler;
				EventHandler value2 = (EventHandler)Delegate.Remove(eventHandler2, value);
				eventHandler = System.Threading.Interlocked.CompareExchange(ref mouseEnter, value2, eventHandler2);
			}
			while (eventHandler != eventHandler2);
		}
	}
	public event EventHandler MouseLeave
	{
		add
		{
			EventHandler eventHandler = mouseLeave;
			EventHandler eventHandler2;
			do
			{
				eventHandler2 = eventHandler;
				EventHandler value2 = (EventHandler)Delegate.Combine(eventHandler2, value);
				eventHandler = System.Threading.Interlocked.CompareExchange(ref mouseLeave, value2, eventHandler2);
			}
			while (eventHandler != eventHandler2);
		}
		remove
		{
			EventHandler eventHandler = mouseLeave;
			EventHandler eventHandler2;
			do
			{
				eventHandler2 = eventHandler;
				EventHandler value2 = (EventHandler)Delegate.Remove(eventHandler2, value);
				eventHandler = System.Threading.Interlocked.CompareExchange(ref mouseLeave, value2, eventHandler2);
			}
			while (eventHandler != eventHandler2);
		}
	}
	protected override string MainElementId => buttonId;
	public bool SkipMouseDoubleClick
	{
		get
		{
			return skipMouseDoubleClick;
		}
		set
		{
			skipMouseDoubleClick = value;
		}
	}
	public ButtonViewController(IHtmlBindable bindedObject, string elementId)
		: base(bindedObject, elementId)
	{
		// For elementId "ok", every DOM update and handler here targets "oktext".
		buttonId = ElementId + "text";
	}
	protected override void SubscribeEvents()
	{
		BindedObject.AddEventHandler(MainElementId, "click", OnClickInternal, true);
		BindedObject.AddEventHandler(MainElementId, "mouseenter", OnMouseLeave, true);
		BindedObject.AddEventHandler(MainElementId, "mouseleave", OnMouseEnter, true);
	}
	protected override void UnsubscribeEvents()
	{
		BindedObject.RemoveEventHandler(MainElementId, "click", OnClickInternal);
		BindedObject.RemoveEventHandler(MainElementId, "mouseenter", OnMouseLeave);
		BindedObject.RemoveEventHandler(MainElementId, "mouseleave", OnMouseEnter);
	}
	private void OnClickInternal(string id, object obj)
	{
		if (Enabled)
		{
			// With SkipMouseDoubleClick on, a payload whose detail is 2 is dropped entirely: no
			// toggle, no Click and no command. In the DOM, detail is the click count, so 2 is the
			// second click of a double-click. Payloads that are not ExpandoObjects, or that have
			// no detail, pass through.
			if (SkipMouseDoubleClick && obj is ExpandoObject expando && ((IDictionary<string, object>)expando).ContainsKey("detail"))
			{
				dynamic args = expando;
				int detail = args.detail;
				if (detail == 2)
				{
					return;
				}
			}
			// The toggle happens before OnClick, so Click handlers and the command already see the
			// new Checked value.
			if (Behavior == ButtonViewControllerBehavior.Checkbox)
			{
				Checked = !Checked;
			}
			OnClick();
		}
	}
	private void OnMouseEnter(string id, object obj)
	{
		if (Enabled)
		{
			this.mouseEnter?.Invoke(this, new EventArgs());
		}
	}
	private void OnMouseLeave(string id, object obj)
	{
		if (Enabled)
		{
			this.mouseLeave?.Invoke(this, new EventArgs());
		}
	}
	protected override void UpdateEnability()
	{
		// Disabled state is shown two ways: the "disabled" class for styling, and the disabled
		// attribute, sent as "True" or "False" by bool.ToString().
		BindedObject.UpdateHtml(MainElementId, Enabled ? HtmlAction.RemoveClass : HtmlAction.AddClass, "disabled");
		BindedObject.UpdateHtml(MainElementId, HtmlAction.SetDisabled, (!Enabled).ToString());
	}
	protected override void UpdateVisibility()
	{
		BindedObject.UpdateHtml(MainElementId, Visible ? HtmlAction.RemoveClass : HtmlAction.AddClass, "hide");
	}
	private void OnChecked()
	{
		BindedObject.UpdateHtml(MainElementId, @checked ? HtmlAction.AddClass : HtmlAction.RemoveClass, "highlighted");
	}
	private void OnClick()
	{
		// Click subscribers run before TryExecuteCommand, so an exception thrown by a handler
		// stops the command from running.
		this.click?.Invoke(this, new EventArgs());
		this.TryExecuteCommand();
	}
}

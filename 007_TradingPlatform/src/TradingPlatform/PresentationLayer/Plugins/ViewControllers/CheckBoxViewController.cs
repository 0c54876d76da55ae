/*
 * Binds a checkbox input (ValueId), its label, a "fakeLabel" element and a "comment" element, with
 * ids derived from ElementId. User changes arrive as "change" events that carry a bool and go
 * through the Checked setter. That setter writes the checked state back to the input and notifies
 * listeners. Label, Comment and Tooltip write straight to their elements.
 */
using System.Web;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;
public class CheckBoxViewController : ViewController
{
	private string label;
	private bool @checked;
	private string comment;
	private readonly string fakeLabelId;
	private readonly string commentId;
	[Bindable("label")]
	public string Label
	{
		get
		{
			return label;
		}
		set
		{
			// The label passes through _() and is HTML-encoded before it becomes inner HTML.
			// Comment, below, is written raw.
			if (!(label == value))
			{
				label = value;
				BindedObject.UpdateHtml(LabelId, HtmlAction.SetInnerHtml, HttpUtility.HtmlEncode(label._()));
			}
		}
	}
	[Bindable("checked")]
	public virtual bool Checked
	{
		get
		{
			return @checked;
		}
		set
		{
			if (SetValue(ref @checked, value))
			{
				OnChecked();
				OnValueChanged();
			}
		}
	}
	public string Comment
	{
		get
		{
			return comment;
		}
		set
		{
			if (!(comment == value))
			{
				comment = value;
				BindedObject.UpdateHtml(commentId, HtmlAction.SetInnerHtml, comment);
			}
		}
	}
	public override string Tooltip
	{
		get
		{
			return base.Tooltip;
		}
		set
		{
			base.Tooltip = value;
			BindedObject.UpdateHtml(fakeLabelId, HtmlAction.SetTooltip, value);
			BindedObject.UpdateHtml(LabelId, HtmlAction.SetTooltip, value);
		}
	}
	public string FakeLabelClass
	{
		set
		{
			BindedObject.UpdateHtml(fakeLabelId, HtmlAction.SetClass, value);
		}
	}
	public CheckBoxViewController(IHtmlBindable bindedObject, string elementId)
		: base(bindedObject, elementId)
	{
		fakeLabelId = ElementId + "fakeLabel";
		commentId = ElementId + "comment";
	}
	protected override void OnInitialize()
	{
		base.OnInitialize();
		// Pointing the for attribute of both labels at the input makes a click on either label
		// toggle the checkbox in the browser.
		BindedObject.UpdateHtml(LabelId, HtmlAction.SetAttributeFor, ValueId);
		BindedObject.UpdateHtml(fakeLabelId, HtmlAction.SetAttributeFor, ValueId);
		// comment starts as null, so this assignment counts as a change and empties the comment
		// element.
		Comment = string.Empty;
	}
	protected override void OnPopulate()
	{
		// The checked state is written to the input before the base populate runs.
		OnChecked();
		base.OnPopulate();
	}
	protected override void SubscribeEvents()
	{
		BindedObject.AddEventHandler(ValueId, "change", OnChange, true);
	}
	protected override void UnsubscribeEvents()
	{
		BindedObject.RemoveEventHandler(ValueId, "change", OnChange);
	}
	protected override void UpdateVisibility()
	{
		base.UpdateVisibility();
		BindedObject.UpdateHtml(LabelId, Visible ? HtmlAction.RemoveClass : HtmlAction.AddClass, "hide");
		BindedObject.UpdateHtml(fakeLabelId, Visible ? HtmlAction.RemoveClass : HtmlAction.AddClass, "hide");
		BindedObject.UpdateHtml(ContainerId, Visible ? HtmlAction.RemoveClass : HtmlAction.AddClass, "hide");
	}
	private void OnChange(string id, object obj)
	{
		// Payloads that aren't bool are ignored. A bool goes through the setter, so echoing the
		// current value causes no update.
		if (obj is bool)
		{
			bool value = (bool)obj;
			Checked = value;
		}
	}
	public void Localize()
	{
		BindedObject.UpdateHtml(LabelId, HtmlAction.SetInnerHtml, HttpUtility.HtmlEncode(label._()));
	}
	private void OnChecked()
	{
		BindedObject.UpdateHtml(ValueId, HtmlAction.SetChecked, @checked.ToString());
	}
}

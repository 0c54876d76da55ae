/*
 * Controls an "info" template row with a label and a value element. Label is set from labelText in
 * Localize, Value is data-bound and written as inner HTML, and Color swaps a CSS class on the
 * value element.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace OrderEntryPanel.ViewControllers.ModifyScreens;

public class InfoViewController : TemplateViewController
{
	public const string COLOR_RED = "redColor";
	public const string COLOR_GREEN = "greenColor";
	public const string COLOR_BLUE = "blueColor";

	private string label;
	private string value;
	private string color;
	private readonly string labelText;

	public InfoViewController(IHtmlBindable bindedObject, string labelText)
		: base(bindedObject, "info")
	{
		this.labelText = labelText;
	}

	public string Label
	{
		get => label;
		set
		{
			// Label is not bindable, so it compares by hand and only pushes HTML when the text
			// changes.
			if (label == value) return;
			label = value;
			BindedObject.UpdateHtml(LabelId, HtmlAction.InnerHtml, label);
		}
	}

    [Bindable("value")]
	public string Value
	{
		get => value;
		set
		{
			if (!SetValue(ref this.value, value)) return;
			BindedObject.UpdateHtml(ValueId, HtmlAction.InnerHtml, this.value);
		}
	}

	[Bindable("color")]
	public string Color
	{
		get => color;
		set
		{
			var previous = color;
			if (!SetValue(ref color, value)) return;
			// The old class is removed before the new one is added, so switching colors does not
			// leave the previous class on the value element.
			BindedObject.UpdateHtml(ValueId, HtmlAction.RemoveClass, previous);
			BindedObject.UpdateHtml(ValueId, HtmlAction.AddClass, color);
		}
	}

	protected override void OnInitialize()
	{
		base.OnInitialize();
		Value = string.Empty;
	}

	public override void Localize()
	{
		Label = loc._(labelText);
		base.Localize();
	}
}

/*
 * A check box whose Name is written to the name attribute of its value element, so radios sharing
 * one name form a group. Setting an unchanged name writes nothing.
 */
using TradingPlatform.BusinessLayer.DataBinding;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;

public class RadioButtonViewController : CheckBoxViewController {
	private string _name;

	public string Name {
		get => _name;
		set {
			if (_name == value)
				return;
			_name = value;
			BindedObject.UpdateHtml(ValueId, HtmlAction.SetAttributeName, _name);
		}
	}

	public RadioButtonViewController(IHtmlBindable bindedObject, string elementId) : base(bindedObject, elementId) { }
}

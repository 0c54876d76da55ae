/*
 * Shows a progress value in two elements derived from the controller id. "<id>_info" gets a CSS
 * width, and "<id>_progress" gets the formatted number plus a "left" or "right" class, depending
 * on whether the value is below 0.5. _rightProgressBar remembers which class is applied, so the
 * classes are swapped only when the value crosses that point.
 */
using System.Globalization;

using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;

public sealed class ProgressBarViewController : ViewController {
	private const string Right = "right";
	private const string Left = "left";
	private readonly string _progressProgressId;
	private readonly string _progressInfoId;

	private float _progressPrecent;
	private string _valueFormat = "F1";
	private bool _rightProgressBar;

	protected override string MainElementId => _progressInfoId;

	public string ValueFormat { get => _valueFormat; set => _valueFormat = value; }

	public float ProgressPrecent {
		get => _progressPrecent;
		set {
			_progressPrecent = value;

			if (_progressPrecent < 0.5f) {
				if (_rightProgressBar) {
					BindedObject.UpdateHtml(_progressProgressId, HtmlAction.RemoveClass, Right);
					BindedObject.UpdateHtml(_progressProgressId, HtmlAction.AddClass, Left);
					_rightProgressBar = false;
				}
			} else {
				if (!_rightProgressBar) {
					BindedObject.UpdateHtml(_progressProgressId, HtmlAction.RemoveClass, Left);
					BindedObject.UpdateHtml(_progressProgressId, HtmlAction.AddClass, Right);
					_rightProgressBar = true;
				}
			}

			// The width uses en-US so the CSS gets a dot separator; for example, 42.5 with F1
			// gives "width : 42.5%". The displayed text follows the default UI culture.
			BindedObject.UpdateHtml(_progressInfoId, HtmlAction.SetAttributeStyle, "width : " + _progressPrecent.ToString(ValueFormat, CultureInfo.GetCultureInfoByIetfLanguageTag("en-US")) + "%");
			BindedObject.UpdateHtml(_progressProgressId, HtmlAction.SetInnerHtml, _progressPrecent.ToString(ValueFormat, System.Globalization.CultureInfo.DefaultThreadCurrentUICulture));
		}
	}

	public ProgressBarViewController(IHtmlBindable bindedObject, string elementId) : base(bindedObject, elementId) {
		_progressProgressId = ElementId + "_progress";
		_progressInfoId = ElementId + "_info";
	}

	protected override void OnPopulate() {
		base.OnPopulate();
		// Marking the bar as right before setting 0 forces the setter to swap in the "left" class
		// on every populate.
		_rightProgressBar = true;
		ProgressPrecent = 0;
	}
}

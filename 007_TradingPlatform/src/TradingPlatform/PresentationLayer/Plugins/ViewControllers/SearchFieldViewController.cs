/*
 * Binds a text input with id "<ElementId>_input" and turns its edits into searches. A change event
 * stores the text, raises ValueChanged and starts a search, and Enter starts one when the text is
 * not empty. Each search gets a fresh cancellation token after the previous one is canceled.
 * Search and OnMuseDown are empty hooks for subclasses.
 */
using System.Collections.Generic;
using System.Threading;

using TradingPlatform.BusinessLayer.DataBinding;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;

public class SearchFieldViewController : ViewController {
	private const string Tag = "input";
	private readonly string _inputId;
	private string _text;
	private CancellationTokenSource _cancellationTokenSource;

	protected override string MainElementId => _inputId;

	public string Text {
		get => _text;
		set {
			_text = value;
			// Setting Text also writes it into the input, including text that came from the
			// input's own change event.
			HandleSetText();
		}
	}

	private CancellationTokenSource CancelationSource { get => _cancellationTokenSource; set => _cancellationTokenSource = value; }

	public SearchFieldViewController(IHtmlBindable bindedObject, string templateName) : base(bindedObject, templateName) {
		_inputId = ElementId + "_input";
	}

	protected override void SubscribeEvents() {
		base.SubscribeEvents();
		BindedObject.AddEventHandler(_inputId, JavaScriptHandlerEvents.Change, HandleChange, true, "input");
		BindedObject.AddEventHandler(_inputId, JavaScriptHandlerEvents.KeyPress, OnKeyPress, true, "input");
		BindedObject.AddEventHandler(_inputId, JavaScriptHandlerEvents.MouseDown, OnMuseDown, true, "input");
	}

	protected override void UnsubscribeEvents() {
		base.UnsubscribeEvents();
		BindedObject.RemoveEventHandler(_inputId, JavaScriptHandlerEvents.Change, HandleChange);
		BindedObject.RemoveEventHandler(_inputId, JavaScriptHandlerEvents.KeyPress, OnKeyPress);
		BindedObject.RemoveEventHandler(_inputId, JavaScriptHandlerEvents.MouseDown, OnMuseDown);
	}

	protected virtual void OnMuseDown(string elementId, object args) {

	}

	private void HandleChange(string _1, object value) {
		// A payload that is not a string leaves Text unchanged, but ValueChanged and the search
		// still run.
		if (value is string str)
			Text = str;
		OnValueChanged(null);
		RequestSearch();
	}

	protected virtual void OnKeyPress(string elementId, object args) {
		if (args is Dictionary<string, object> wholeEventArgs && wholeEventArgs["key"]?.ToString() == "Enter" && !string.IsNullOrEmpty(Text) && Text != "") {
			RequestSearch();
		}
	}

	protected void RequestSearch() {
		// Canceling the previous source signals any search still running on its token that it has
		// been superseded.
		CancelationSource?.Cancel();
		CancelationSource = new CancellationTokenSource();

		Search(CancelationSource.Token);
	}

	protected virtual void Search(CancellationToken token) {

	}

	private void HandleSetText() {
		BindedObject.UpdateHtml(_inputId, HtmlAction.SetValueString, _text);
	}
}

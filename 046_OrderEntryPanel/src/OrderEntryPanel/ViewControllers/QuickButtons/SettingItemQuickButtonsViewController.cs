/*
 * Renders a setting value as rows of quick buttons: each line of the QuickButtons text is a row,
 * and each ';'-separated entry is a button. Every change of QuickButtons or Width, and every
 * populate, rebuilds all buttons from scratch via Clear. Each button carries a QuickButtonAction
 * in its Tag, and both a click and ExecuteCommand pass that action to TryExecuteCommand.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Extensions;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace OrderEntryPanel.ViewControllers.QuickButtons;

internal class SettingItemQuickButtonsViewController : SettingItemViewController
{
	private const string ROW_TEMPLATE = "qtyButtonsRow";
	private const string BUTTON_TEMPLATE = "qtyButton";
	private const char BUTTON_SEPARATOR = ';';
	private const int PADDING = 5;

	private string quickButtons;
	private int width;

	private readonly string wrapperId;
	/// <summary>
	/// Buttons in creation order across all rows, which ExecuteCommand indexes as one flat list;
	/// e.g. rows "1;2" and "3" make index 2 the "3" button.
	/// </summary>
	private readonly IList<ButtonViewController> buttons;

	public SettingItemQuickButtonsViewController(IHtmlBindable bindedObject, SettingItem settingItem)
		: base(bindedObject, settingItem, SettingItemQuickButtons.NAME, null)
	{
		wrapperId = ElementId + ":wrapper";
		buttons = new List<ButtonViewController>();
	}

	/// <summary>
	/// List of values in line
	/// </summary>
	[Bindable("quickButtons")]
	public string QuickButtons
	{
		get => quickButtons;
		set
		{
			if (!SetValue(ref quickButtons, value)) return;
			PopulateButtons();
		}
	}

	/// <summary>
	/// Width
	/// </summary>
	[Bindable("width")]
	public override int Width
	{
		get => width;
		set
		{
			if (!SetValue(ref width, value)) return;
			PopulateButtons();
		}
	}
	
	/// <summary>
	/// Execute command with button command
	/// </summary>
	/// <param name="buttonIndex">button index</param>
	public void ExecuteCommand(int buttonIndex)
	{
		if (buttonIndex < 0 || buttonIndex >= buttons.Count)
			return;
		var button = buttons[buttonIndex];
		this.TryExecuteCommand(button.Tag);
	}

	protected override void BindContext()
	{
		base.BindContext();
		// QuickButtons takes its text from the setting item's value, while width and command bind
		// under their own names.
		Bind("quickButtons", "value").ApplyValue();
		Bind("width").ApplyValue();
		Bind("command").ApplyValue();
	}

	protected override void OnPopulate()
	{
		base.OnPopulate();
		PopulateButtons();
	}

	private void PopulateButtons()
	{
		Clear();
		if (string.IsNullOrEmpty(QuickButtons)) return;

		// Empty lines are dropped, so row ids count only non-empty lines: "1;2\n\n3" gives row0
		// and row1.
		var rowStrings = QuickButtons.Split(new[] { "\r\n", "\r", "\n" }, StringSplitOptions.RemoveEmptyEntries);
		if (!rowStrings.Any()) return;

		for (var i = 0; i < rowStrings.Length; i++)
		{
			var rowId = $"row{i}";
			AddRow(rowId, rowStrings[i]);
		}
	}

	private void AddRow(string rowId, string row)
	{
		// The row template is inserted before its entries are split, so a line of only separators
		// still leaves an empty row.
		BindedObject.InsertTemplate(ROW_TEMPLATE, rowId, wrapperId);
		var valueStrings = row.Split(BUTTON_SEPARATOR, StringSplitOptions.RemoveEmptyEntries);
		if (!valueStrings.Any()) return;

		// Width minus one padding per button, shared equally and truncated: Width 200 with 3
		// buttons gives (200 - 5 - 10) / 3 = 61.67, so 61.
		var buttonWidth = (int)Math.Truncate((Width - (double)PADDING - (valueStrings.Length - 1) * PADDING) / valueStrings.Length);
		for (var i = 0; i < valueStrings.Length; i++)
		{
			var buttonId = $"{rowId}button{i}";
			var value = valueStrings[i].Trim();
			var button = AddButton(buttonId, rowId, value);
			button.Text = value;
			button.Width = buttonWidth;
		}
	}

	private ButtonViewController AddButton(string buttonId, string rowId, string buttonValue)
	{
		BindedObject.InsertTemplate(BUTTON_TEMPLATE, $"{buttonId}:button", rowId);

		var operation = QuickButtonOperation.SetValue;
		// Only the first character is read as an operator and stripped, so "-5" means deduct 5
		// rather than set -5, and text with no operator sets the value.
		switch (buttonValue.FirstOrDefault())
		{
			case '+':
				{
					operation = QuickButtonOperation.Add;
					buttonValue = buttonValue.Substring(1);
					break;
				}
			case '*':
				{
					operation = QuickButtonOperation.Multiply;
					buttonValue = buttonValue.Substring(1);
					break;
				}
			case '-':
				{
					operation = QuickButtonOperation.Deduct;
					buttonValue = buttonValue.Substring(1);
					break;
				}
			case '/':
				{
					operation = QuickButtonOperation.Divide;
					buttonValue = buttonValue.Substring(1);
					break;
				}
		}

		// Anything that does not parse as a number, such as "Clear" or a bare "+", becomes a Clear
		// action. In that case value stays 0. A dot is a decimal point in any locale; other text
		// (a comma decimal under a comma locale) is still read with the current culture.
		var hasValue = double.TryParse(buttonValue, NumberStyles.Float, CultureInfo.InvariantCulture, out var value)
		               || double.TryParse(buttonValue, out value);
		if (!hasValue)
			operation = QuickButtonOperation.Clear;

		var button = new ButtonViewController(BindedObject, buttonId);
		button.Initialize();
		button.Populate();
		button.Click += ButtonOnClick;
		button.Tag = new QuickButtonAction
		{
			Operation = operation,
			Value = value
		};
		buttons.Add(button);

		return button;
	}

	private void Clear()
	{
		foreach (var button in buttons)
		{
			// Handlers are detached before disposal and the wrapper's HTML is emptied, so a
			// rebuild starts with no old buttons or markup.
			button.Click -= ButtonOnClick;
			button.Dispose();
		}
		buttons.Clear();
		BindedObject.UpdateHtml(wrapperId, HtmlAction.InnerHtml, string.Empty);
	}

	public override void Dispose()
	{
		Clear();
		base.Dispose();
	}

	private void ButtonOnClick(object sender, EventArgs e)
	{
		// Senders that are not a ButtonViewController are ignored.
		var button = sender as ButtonViewController;
		if (button == null)
			return;

		this.TryExecuteCommand(button.Tag);
	}
}

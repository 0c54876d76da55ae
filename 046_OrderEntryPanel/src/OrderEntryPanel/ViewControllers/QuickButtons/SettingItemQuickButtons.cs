using System.Windows.Input;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;

namespace OrderEntryPanel.ViewControllers.QuickButtons;

/// <summary>
/// SettingItem for value changing quick buttons
/// </summary>
public class SettingItemQuickButtons : SettingItem
{
	/// <summary>
	/// Element type name
	/// </summary>
	public const string NAME = "qtyButtons";

	private int width;
	private ICommand command;

	/// <summary>
	/// Setting item. List of values, separated by "line breaks"
	/// </summary>
	/// <param name="value">value</param>
	/// <param name="sortIndex">list sorting index</param>
	public SettingItemQuickButtons(string value, int sortIndex = 0)
		: base(NAME, value, sortIndex)
	{
	}

	/// <summary>
	/// Copy constructor used by GetCopy; the base copies name, value and sort index, and width and
	/// command are carried over here so a copy renders and acts the same.
	/// </summary>
	private SettingItemQuickButtons(SettingItemQuickButtons origin)
		: base(origin)
	{
		Width = origin.Width;
		Command = origin.Command;
	}

	/// <summary>
	/// Type of the setting
	/// </summary>
	public override SettingItemType Type => SettingItemType.QuickButtons;

	/// <summary>
	/// Width
	/// </summary>
	[Bindable("width")]
	public int Width
	{
		get => width;
		// SetValue raises change notification only when the value differs, so bound views
		// repopulate only on a real change.
		set => SetValue(ref width, value);
	}

	/// <summary>
	/// Command to process
	/// </summary>
	[Bindable("command")]
	public ICommand Command
	{
		get => command;
		set => SetValue(ref command, value);
	}

	/// <summary>
	/// Copy setting
	/// </summary>
	public override SettingItem GetCopy()
	{
		return new SettingItemQuickButtons(this);
	}

	/// <summary>
	/// Is the value being set valid (for any reason)
	/// </summary>
	protected override bool IsValueTypeValid(object value)
	{
		// Only strings are accepted, because the value is parsed as newline-separated rows of
		// semicolon-separated buttons.
		return value is string;
	}
}

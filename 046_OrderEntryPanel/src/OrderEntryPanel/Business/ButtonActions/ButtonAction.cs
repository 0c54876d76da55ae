/*
 * Base for the order-entry panel's buttons, holding bindable text, tooltip, enabled, visible,
 * hidden and command state; derived classes set their labels in constructors and override
 * IsAllowed. CheckEnability turns IsAllowed into Enabled, and Settings exposes one show/hide flag
 * keyed by Id.
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using System.Collections.Generic;
using System.Windows.Input;
using OrderEntryPanel.ViewModels;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.BusinessLayer.Utils;

public class ButtonAction : BindableEntity, ICommandBindableEntity, ICustomizable
{
	private string text;
	private string tooltip;
	private bool enabled;
	private bool visible;
	private bool hidden;
	private ICommand command;

	protected string SettingsText;
	protected string FullText;
	protected string SlimText;

	protected ButtonAction(string id, Action<object> action)
	{
		this.Id = id;
		this.Visible = true;
		this.Hidden = false;
		this.IsSlimModeEnabled = false;
		this.Command = new BindingCommand(action);
	}

	[Bindable("text")] public string Text
	{
		get => this.text;
		set => this.SetValue(ref this.text, value);
	}

	[Bindable("tooltip")] public string Tooltip
	{
		get => this.tooltip;
		set => this.SetValue(ref this.tooltip, value);
	}


	[Bindable("enabled")] public bool Enabled
	{
		get => this.enabled;
		set => this.SetValue(ref this.enabled, value);
	}

	[Bindable("visible")] public bool Visible
	{
		get => this.visible;
		set => this.SetValue(ref this.visible, value);
	}

	[Bindable("hidden")] public bool Hidden
	{
		get => this.hidden;
		set => this.SetValue(ref this.hidden, value);
	}

	[Bindable("command")] public ICommand Command
	{
		get => this.command;
		set => this.SetValue(ref this.command, value);
	}

	public bool IsSlimModeEnabled
	{
		// Copies the current label into Text only at the moment of assignment; true picks SlimText
		// and false picks FullText.
		set => this.Text = value ? this.SlimText : this.FullText;
	}

	public string Id { get; }

	public string ContextMenuName { get; protected set; }

	private protected string SettingsShowName => this.Id + ".show";

	public virtual IList<SettingItem> Settings
	{
		// Builds a fresh list on every read, holding the inverse of Hidden.
		get => new List<SettingItem> { new SettingItemBoolean(this.SettingsShowName, !this.Hidden) { Text = loc._(this.SettingsText), SortIndex = 100, } };
		// Reads the item named id.show, falling back to the current shown state, and stores its
		// inverse: a value of false hides the button.
		set => this.Hidden = !value.GetValueOrDefault(!this.Hidden, this.SettingsShowName);
	}

	public void CheckEnability(EmbeddedOrderEntryViewModel viewModel)
	{
		this.Enabled = this.IsAllowed(viewModel);
	}

	private protected virtual bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
	{
		// A null AllowedOperations means not allowed. Derived overrides call this first with &&,
		// so they read AllowedOperations members only when it is non-null.
		return viewModel.AllowedOperations?.IsTradingAllowed ?? false;
	}
}

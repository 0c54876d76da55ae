/*
 * Provides the shared editing form for an alert monitor on an HTML-bound view: a
 * custom-description checkbox and text box, an after-execution drop-down, and delete, save and
 * cancel buttons. The constructor creates each controller for its browser element id, then
 * initializes and populates it at once. BindContext links controller properties to context
 * properties and pushes the current values into the controls. Localize sets the visible texts, and
 * Dispose releases the base view and then each controller.
 */
namespace AlertsManagerPanel.Views;

using System;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

public abstract class AlertMonitorView : BindableView, ILocalizable
{
	private readonly CheckBoxViewController useCustomDescriptionCheckbox;
	private readonly TextBoxViewController descriptionTextBox;
	private readonly DropDownViewController afterExecutionDropDown;
	private readonly ButtonViewController deleteButton;
	private readonly ButtonViewController saveButton;
	private readonly ButtonViewController cancelButton;

	protected AlertMonitorView(IHtmlBindable browser)
	{
		this.useCustomDescriptionCheckbox = new CheckBoxViewController(browser, "useCustomDescription");
		this.useCustomDescriptionCheckbox.Initialize();
		this.useCustomDescriptionCheckbox.Populate();
		this.descriptionTextBox = new TextBoxViewController(browser, "description", false);
		this.descriptionTextBox.Initialize();
		this.descriptionTextBox.Populate();
		
		// Builds one ComboItem for each AlertMonitorAfterExecutionAction value, with the value's
		// description as text and the value itself attached, so the selected item carries the enum
		// that the binding converts.
		this.afterExecutionDropDown = new DropDownViewController(browser, "afterExecution")
		{
			Items = Enum.GetValues<AlertMonitorAfterExecutionAction>()
				.Select(i => new ComboItem(i.GetDescription(), i))
				.ToList()
		};
		this.afterExecutionDropDown.Initialize();
		this.afterExecutionDropDown.Populate();

		this.deleteButton = new ButtonViewController(browser, "delete");
		this.deleteButton.Initialize();
		this.deleteButton.Populate();
		this.saveButton = new ButtonViewController(browser, "save");
		this.saveButton.Initialize();
		this.saveButton.Populate();
		this.cancelButton = new ButtonViewController(browser, "cancel");
		this.cancelButton.Initialize();
		this.cancelButton.Populate();
	}

	protected override void BindContext()
	{
		base.BindContext();
        this.Bind(this.useCustomDescriptionCheckbox, "checked", "useCustomDescription").ApplyValue();
        // Both enabled and checked follow useCustomDescription, so the description can be edited
        // only while the checkbox is checked.
        this.Bind(this.descriptionTextBox, "enabled", "useCustomDescription").ApplyValue();
        this.Bind(this.descriptionTextBox, "text", "description").ApplyValue();
        this.Bind(this.afterExecutionDropDown, "selectedItem", "afterExecutionAction").WithConvertor(new EnumToComboItemConverter()).ApplyValue();
        // Delete is shown only while the context reports isEditingNow.
        this.Bind(this.deleteButton, "visible", "isEditingNow").ApplyValue();
        this.Bind(this.deleteButton, "command", "deleteCommand").ApplyValue();
        this.Bind(this.saveButton, "command", "saveCommand").ApplyValue(); 
        this.Bind(this.cancelButton, "command", "cancelCommand").ApplyValue();
	}

	/// <summary>
	/// Virtual, so derived views can override it to localize their own controls.
	/// </summary>
	public virtual void Localize()
	{
		this.useCustomDescriptionCheckbox.Label = loc._("Custom description");
		this.afterExecutionDropDown.Localize();
		this.saveButton.Text = loc._("Save");
		this.cancelButton.Text = loc._("Cancel");
	}

	/// <summary>
	/// Disposes the base view first, then each controller in the order the constructor created
	/// them.
	/// </summary>
	public override void Dispose()
	{
		base.Dispose();
		this.useCustomDescriptionCheckbox.Dispose();
		this.descriptionTextBox.Dispose();
		this.afterExecutionDropDown.Dispose();
		this.deleteButton.Dispose();
		this.saveButton.Dispose();
		this.cancelButton.Dispose();
	}
}

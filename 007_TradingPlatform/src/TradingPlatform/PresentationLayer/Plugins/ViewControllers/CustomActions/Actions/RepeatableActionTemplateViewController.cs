/*
 * Adds a repeat toggle to an action row: a button controller acts as a checkbox whose state lives
 * both in needRepeatAction and in the row's settings under RepeatOptionKey. The constructor reads
 * the stored flag, populate pushes it to the checkbox, and each click flips it, redraws the
 * checkbox and raises a value change.
 */
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomActions;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomActions.Actions;

internal partial class RepeatableActionTemplateViewController : CustomActionTemplateViewController
{
    protected readonly ButtonViewController repeatCheckbox;
    protected bool needRepeatAction;

    /// <summary>
    /// The setter writes the field and the stored setting together, so changing the flag through
    /// this property keeps the two in step.
    /// </summary>
    public bool NeedRepeatAction
    {
        get => needRepeatAction;

        set
        {
            needRepeatAction = value;
            settingsHolder[RepeatOptionKey].Value = value;
        }
    }

    public RepeatableActionTemplateViewController(IHtmlBindable bindedObject, string templateName, CustomActionType actionType,
        ActionWrapper actionWrapper, string parentId = null) : base(bindedObject, templateName, actionType, actionWrapper, parentId)
    {
        repeatCheckbox = new ButtonViewController(BindedObject, ElementId + OnCheckboxRepeatActionIdSubmitId);

        // A missing or non-boolean stored value leaves the flag at false.
        if (settingsHolder[RepeatOptionKey].Value is bool value)
            needRepeatAction = value;
    }

    protected override void OnInitialize()
    {
        base.OnInitialize();

        repeatCheckbox.Initialize();
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();

        repeatCheckbox.Populate();

        UpdateRepeatCheckboxElement();
    }

    public override void Localize()
    {
        base.Localize();

        if (repeatCheckbox != null)
        {
            repeatCheckbox.Tooltip = loc._("If true - order will be filled once");
        }
    }

    #region Events
    protected override void SubscribeEvents()
    {
        base.SubscribeEvents();

        repeatCheckbox.Click += OnRepeatActionCheckboxClicked;
    }

    protected override void UnsubscribeEvents()
    {
        base.UnsubscribeEvents();

        repeatCheckbox.Click -= OnRepeatActionCheckboxClicked;
    }

    public override void Dispose()
    {
        if (repeatCheckbox != null)
        {
            repeatCheckbox.Click -= OnRepeatActionCheckboxClicked;
            repeatCheckbox.Dispose();
        }

        base.Dispose();
    }
    #endregion
    #region Events Handlers

    private void OnRepeatActionCheckboxClicked(object sender, EventArgs e)
    {
        // The toggle goes through the property so the setting follows: a stored false becomes
        // true, and the checkbox is drawn checked before listeners are told.
        NeedRepeatAction = !NeedRepeatAction;

        UpdateRepeatCheckboxElement();

        OnValueChanged(this);
    }

    #endregion
    #region Private methods

    private void UpdateRepeatCheckboxElement()
    {
        repeatCheckbox.Checked = NeedRepeatAction;
    }

    #endregion
}

/*
 * Edits one alert setting, either a plain alert or a filter alert chosen by the alert's
 * FilterAlert flag, by composing child controllers for the name, the condition set, the custom
 * actions, trade confirmation, repeat and expiry parameters, an enabled checkbox and a description
 * label. OnInitialize inserts the HTML templates, initializes each child and subscribes to its
 * events. It then hides the plain-alert details for filter alerts and localizes the texts.
 * OnPopulate pushes the current AlertData values into the children. Child change events write
 * straight back into the shared AlertData and forward to OnValueChanged. Adding or removing
 * conditions or actions recomputes whether the enabled checkbox may be used.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomActions;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers.TableFilterControllers;

    /// <summary>
    /// View controller for <see cref="SettingItemAlertData"/> containing alert description and actions
    /// </summary>
    public class SettingItemAlertDataViewController : SettingItemViewController
    {
        /// <summary>
        /// Explains should the view controller operate <see cref="AlertData"/> or <see cref="FilterAlertData"/>
        /// </summary>
        private enum SettingItemAlertType
        {
            /// <summary>
            /// Value denotes that the view controller should operate <see cref="AlertData"/>
            /// </summary>
            Alert,
            /// <summary>
            /// Value denotes that the view controller should operate <see cref="FilterAlertData"/>
            /// </summary>
            FilterAlert
        }
        private const string TemplateName = "Alert";
        private const string NameTextBoxId = "nameTextBox";
        private const string HeaderId = "headerLabel";
        private const string NeedConcfirmCheckBoxId = "checkBox";
        private const string ConfirmTradingOperationDescriptionId = "confirmTradingOperation";
        private const string DescriptionId = "description";
        private const string ConditionSeparatorId = "conditionSeparator";
        private const string RepeatActionsParameterssId = "RepeatActionsParameters";
        private const string ExpiryAlertParametersId = "ExpiryAlertParameters";
        private readonly ConditionSetViewController conditionSetViewController;
        private readonly CustomActionsContainerTemplateViewController customActionsContainerTemplateViewController;
        private TextBoxViewController nameTextBoxViewController;
        private LabelViewController descriptionLabelViewController;
        private CheckBoxViewController enabledCheckboxViewController;
        private CheckBoxViewController needConfirmTradingCheckBoxViewController;
        private RepeatActionsParametersController repeatActionsParametersController;
        private ExpiryAlertParametersController expiryAlertParametersController;

        /// <summary>
        /// Shared with the condition set, actions, repeat and expiry controllers, which all receive
        /// this same instance in the constructor. The handlers below mutate it in place rather than
        /// building a new value.
        /// </summary>
        private AlertData AlertData;
        private SettingItemAlertType settingItemAlertType;

        /// <summary>
        /// Initiates a new instance of SettingItemAlertDataViewController
        /// </summary>
        /// <param name="bindedObject"></param>
        /// <param name="settingItem"></param>
        /// <param name="parentId"></param>
        public SettingItemAlertDataViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null) :
            base(bindedObject, settingItem, HtmlConstants.AlertContainerId, parentId)
        {
            // The setting value must be an AlertData. The `as` cast yields null for any other
            // type, and the very next lines dereference it, so construction would then fail with a
            // NullReferenceException.
            this.AlertData = settingItem.Value as AlertData;
            this.conditionSetViewController = new ConditionSetViewController(this.BindedObject, this.AlertData, HtmlConstants.ConditionSetListId, HtmlConstants.ConditionSetContainerId);
            // The action container is handed the alert's current Actions list and Columns. The
            // actions handler later reads the container's list back into AlertData.
            this.customActionsContainerTemplateViewController = new CustomActionsContainerTemplateViewController(this.BindedObject, this.AlertData.Actions, this.AlertData.Columns, HtmlConstants.ConditionSetContainerId);
            this.nameTextBoxViewController = new TextBoxViewController(this.BindedObject, HtmlConstants.NameTextBoxID);
            this.enabledCheckboxViewController = new CheckBoxViewController(this.BindedObject, HtmlConstants.EnabledCheckBoxId);
            this.needConfirmTradingCheckBoxViewController = new CheckBoxViewController(this.BindedObject, HtmlConstants.NeedConcfirmCheckBoxId);
            this.descriptionLabelViewController = new LabelViewController(this.BindedObject, HtmlConstants.DescriptionId);
            this.repeatActionsParametersController = new RepeatActionsParametersController(this.BindedObject, HtmlConstants.RepeatActionsParameterssId, this.AlertData);
            this.expiryAlertParametersController = new ExpiryAlertParametersController(this.BindedObject, HtmlConstants.ExpiryAlertParametersId, this.AlertData);
            // Fixed for the controller's lifetime. Every later branch between alert and
            // filter-alert behaviour reads this field instead of the flag.
            this.settingItemAlertType = (this.AlertData.FilterAlert ? SettingItemAlertType.FilterAlert : SettingItemAlertType.Alert);
        }

        /// <summary>
        /// Initializes the view controller state.
        /// </summary>
        protected override void OnInitialize()
        {
            base.OnInitialize();
            // The outer "Alert" template is inserted first, because the four plain-alert templates
            // below use it as their parent element.
            this.BindedObject.InsertTemplate(TemplateName, TemplateName);

            // Only plain alerts get DOM templates for the name box, the confirm checkbox and the
            // repeat and expiry parameters. For filter alerts those controllers are still
            // initialized further down but hidden by UpdateHtmlVisibility.
            if (this.settingItemAlertType == SettingItemAlertType.Alert)
            {
                this.BindedObject.InsertTemplate(HtmlConstants.NameTextBoxTemplate, HtmlConstants.NameTextBoxID, TemplateName);
                this.BindedObject.InsertTemplate(HtmlConstants.NeedConcfirmCheckBoxTemplate, HtmlConstants.NeedConcfirmCheckBoxId, TemplateName);
                this.BindedObject.InsertTemplate(HtmlConstants.RepeatActionsParameterssIdTemplate, HtmlConstants.RepeatActionsParameterssId, TemplateName);
                this.BindedObject.InsertTemplate(HtmlConstants.ExpiryAlertParametersIdTemplate, HtmlConstants.ExpiryAlertParametersId, TemplateName);
            }

            // The separator goes into the condition set container before the condition set
            // controller initializes into that same container.
            this.BindedObject.InsertTemplate(HtmlConstants.ConditionSeparatorId, HtmlConstants.ConditionSeparatorId, HtmlConstants.ConditionSetContainerId);
            this.conditionSetViewController.Initialize();
            // Handlers are attached here rather than in SubscribeEvents. Dispose detaches them one
            // by one, so a handler added here must also be removed there.
            this.conditionSetViewController.ValueChanged += this.ConditionSetViewControllerValueChanged;
            // Adding or removing a condition group changes whether the enabled checkbox is usable,
            // so these events lead to UpdateState rather than OnValueChanged.
            this.conditionSetViewController.OnAdd += this.ConditionSetViewControllerOnAdd;
            this.conditionSetViewController.OnRemove += this.ConditionSetViewControllerOnRemove;

            if (this.settingItemAlertType == SettingItemAlertType.Alert)
            {
                // Plain alerts get a second condition separator in the same container. It is
                // inserted after the condition set has been initialized and before the action
                // container is.
                this.BindedObject.InsertTemplate(HtmlConstants.ConditionSeparatorId, HtmlConstants.ConditionSeparatorId, HtmlConstants.ConditionSetContainerId);
            }

            this.customActionsContainerTemplateViewController.Initialize();
            this.customActionsContainerTemplateViewController.ValueChanged += this.CustomActionsContainerTemplateViewControllerValueChanged;
            this.customActionsContainerTemplateViewController.OnAddAction += this.CustomActionsContainerTemplateViewControllerOnAddAction;
            this.customActionsContainerTemplateViewController.OnRemoveAction += this.CustomActionsContainerTemplateViewControllerOnRemoveAction;

            this.needConfirmTradingCheckBoxViewController.Initialize();
            this.needConfirmTradingCheckBoxViewController.ValueChanged += this.NeedConfirmTradingCheckBoxValueChanged;

            this.repeatActionsParametersController.Initialize();
            this.repeatActionsParametersController.ValueChanged += this.RepeatActionsParametersControllerValueChanged;

            this.expiryAlertParametersController.Initialize();
            this.expiryAlertParametersController.ValueChanged += this.ExpiryAlertParametersControllerValueChanged;

            this.nameTextBoxViewController.Initialize();
            this.nameTextBoxViewController.ValueChanged += this.NameTextBoxViewControllerValueChanged;

            this.enabledCheckboxViewController.Initialize();
            this.enabledCheckboxViewController.ValueChanged += this.EnabledCheckboxViewControllerValueChanged;
            // The checkbox reflects the stored flag right away. OnPopulate assigns it again after
            // its Populate call, and UpdateState may later override it.
            this.enabledCheckboxViewController.Checked = this.AlertData.Enabled;

            this.descriptionLabelViewController.Initialize();
            // The description label is shown only for plain alerts.
            this.descriptionLabelViewController.Visible = this.settingItemAlertType != SettingItemAlertType.FilterAlert;

            // Must run after every child has been initialized, since it sets Visible on each of
            // them, including the condition set's collapser button.
            this.UpdateHtmlVisibility();

            // Localizing last means every label and header target already exists in the DOM.
            this.Localize();
        }

        /// <summary>
        /// Localizes the values of the view controller.
        /// </summary>
        public override void Localize()
        {
            base.Localize();

            this.descriptionLabelViewController.Text = loc._(HtmlConstants.DescriptionLabelText, null, HtmlConstants.LocalizationGroup);
            this.nameTextBoxViewController.Label = loc._(HtmlConstants.NameTextBoxText, null, HtmlConstants.LocalizationGroup);
            // The same header element shows a different localized caption depending on whether
            // this is an alert or a filter alert.
            this.BindedObject.UpdateHtml(HtmlConstants.HeaderId, HtmlAction.SetInnerHtml, this.settingItemAlertType == SettingItemAlertType.Alert ? loc._(HtmlConstants.AlertConditionHeader, null, HtmlConstants.LocalizationGroup) : loc._(HtmlConstants.FilterConditionHeader, null, HtmlConstants.LocalizationGroup));
            // The null check is defensive only: the constructor always creates this controller.
            if (this.needConfirmTradingCheckBoxViewController != null)
            {
                this.needConfirmTradingCheckBoxViewController.Label = loc._(HtmlConstants.ConfirmTradingOperation, null, HtmlConstants.LocalizationGroup);
            }
            // Children with their own texts are localized through their own Localize so their
            // labels follow a language change.
            this.repeatActionsParametersController.Localize();
            this.expiryAlertParametersController.Localize();
        }


        /// <summary>
        /// Repeat parameters edit the shared AlertData themselves, so only the change notification
        /// is forwarded.
        /// </summary>
        private void RepeatActionsParametersControllerValueChanged(ViewController viewController)
        {
            this.OnValueChanged();
        }

        /// <summary>
        /// Populates the values to the controls.
        /// </summary>
        protected override void OnPopulate()
        {
            base.OnPopulate();

            // Conditions and actions are populated before UpdateState runs at the end, because
            // UpdateState counts their groups and actions.
            this.conditionSetViewController.Populate();

            this.customActionsContainerTemplateViewController.Populate();

            this.enabledCheckboxViewController.Populate();
            // Each checkbox value is assigned after that checkbox's Populate call.
            this.enabledCheckboxViewController.Checked = this.AlertData.Enabled;

            this.needConfirmTradingCheckBoxViewController.Populate();
            this.needConfirmTradingCheckBoxViewController.Checked = this.AlertData.NeedConfirmTrading;

            this.repeatActionsParametersController.Populate();

            this.expiryAlertParametersController.Populate();

            this.nameTextBoxViewController.Populate();
            // Stored names are HTML-decoded for display, so a stored "&amp;" shows as "&".
            // Assigning Text goes through the text box's change-detecting setter, which calls its
            // OnValueChanged only when the decoded text differs.
            this.nameTextBoxViewController.Text = System.Net.WebUtility.HtmlDecode(this.AlertData.Name);


            this.descriptionLabelViewController.Populate();

            // Runs last so that the enabled checkbox state matches the freshly populated
            // conditions and actions.
            this.UpdateState();
        }

        /// <summary>
        /// Performs the clean-up routines, releases all the resources.
        /// </summary>
        public override void Dispose()
        {
            // Every handler attached in OnInitialize is detached before its child is disposed, so
            // no event reaches this controller once teardown begins.
            this.conditionSetViewController.OnAdd -= this.ConditionSetViewControllerOnAdd;
            this.conditionSetViewController.OnRemove -= this.ConditionSetViewControllerOnRemove;
            this.conditionSetViewController.ValueChanged -= this.ConditionSetViewControllerValueChanged;
            this.conditionSetViewController.Dispose();

            this.customActionsContainerTemplateViewController.OnRemoveAction -= this.CustomActionsContainerTemplateViewControllerOnRemoveAction;
            this.customActionsContainerTemplateViewController.ValueChanged -= this.CustomActionsContainerTemplateViewControllerValueChanged;
            this.customActionsContainerTemplateViewController.OnAddAction -= this.CustomActionsContainerTemplateViewControllerOnAddAction;
            this.customActionsContainerTemplateViewController.Dispose();

            // These three children are null-checked, while the name box, enabled checkbox,
            // condition set and action container are used directly. All of them are created in the
            // constructor.
            if (this.needConfirmTradingCheckBoxViewController != null)
            {
                this.needConfirmTradingCheckBoxViewController.ValueChanged -= this.NeedConfirmTradingCheckBoxValueChanged;
                this.needConfirmTradingCheckBoxViewController.Dispose();
            }
            if (this.repeatActionsParametersController != null)
            {
                this.repeatActionsParametersController.ValueChanged -= this.RepeatActionsParametersControllerValueChanged;
                this.repeatActionsParametersController.Dispose();
            }
            if (this.expiryAlertParametersController != null)
            {
                this.expiryAlertParametersController.ValueChanged -= this.ExpiryAlertParametersControllerValueChanged;
                this.expiryAlertParametersController.Dispose();
            }
            this.nameTextBoxViewController.ValueChanged -= this.NameTextBoxViewControllerValueChanged;
            this.nameTextBoxViewController.Dispose();

            this.enabledCheckboxViewController.ValueChanged -= this.EnabledCheckboxViewControllerValueChanged;
            this.enabledCheckboxViewController.Dispose();

            // base.Dispose runs last, after all children have been released.
            base.Dispose();
        }

        /// <summary>
        /// Removing or adding a condition group can change the hasActions result in UpdateState, so
        /// only the checkbox state is refreshed.
        /// </summary>
        private void ConditionSetViewControllerOnRemove()
        {
            this.UpdateState();
        }

        private void ConditionSetViewControllerOnAdd()
        {
            this.UpdateState();
        }

        private void CustomActionsContainerTemplateViewControllerValueChanged(ViewController obj)
        {
            // The container's whole action list replaces the alert's list instead of being merged
            // into it.
            this.AlertData.Actions = this.customActionsContainerTemplateViewController.actions;
            // IsColoringAlert is recomputed from scratch on each change. For example, with three
            // actions of which one is coloring, it becomes true; once that action stops being
            // coloring, it becomes false.
            this.AlertData.IsColoringAlert = this.customActionsContainerTemplateViewController.actionViewControllers.Any(a => a.IsColoring);
            this.OnValueChanged();
        }

        private void NeedConfirmTradingCheckBoxValueChanged(ViewController obj)
        {
            // Each simple control handler copies its one value into AlertData and then raises this
            // controller's own change notification.
            this.AlertData.NeedConfirmTrading = this.needConfirmTradingCheckBoxViewController.Checked;
            this.OnValueChanged();
        }

        private void ConditionSetViewControllerValueChanged(ViewController obj)
        {
            this.OnValueChanged();
        }

        private void ExpiryAlertParametersControllerValueChanged(ViewController obj)
        {
            this.OnValueChanged();
        }

        private void CustomActionsContainerTemplateViewControllerOnAddAction(ActionWrapper obj)
        {
            // The new wrapper is appended to AlertData.Actions directly. UpdateState can then find
            // a non-zero action count and enable the checkbox.
            this.AlertData.Actions.Add(obj);
            this.UpdateState();
        }

        private void NameTextBoxViewControllerValueChanged(ViewController obj)
        {
            // The raw text box value is stored as the name, without re-encoding the HTML that
            // OnPopulate decoded.
            this.AlertData.Name = this.nameTextBoxViewController.Text;
            this.OnValueChanged();
        }

        private void EnabledCheckboxViewControllerValueChanged(ViewController obj)
        {
            this.AlertData.Enabled = this.enabledCheckboxViewController.Checked;
            this.OnValueChanged();
        }

        /// <summary>
        /// Only the enabled checkbox state is recomputed here.
        /// </summary>
        private void CustomActionsContainerTemplateViewControllerOnRemoveAction(ActionWrapper obj)
        {
            this.UpdateState();
        }

        private void UpdateHtmlVisibility()
        {
            // Visibility is decided once from the alert type: plain alerts show all details, and
            // filter alerts hide them.
            bool showDetails = this.settingItemAlertType == SettingItemAlertType.Alert;
            if (showDetails)
            {
                // The separator is toggled through the HTML layer using the true and false string
                // constants, while the child controllers below use their Visible property.
                this.BindedObject.UpdateHtml(HtmlConstants.ConditionSeparatorId, HtmlAction.SetVisible, HtmlConstants.TrueStringValue);
            }
            else
            {
                this.BindedObject.UpdateHtml(HtmlConstants.ConditionSeparatorId, HtmlAction.SetVisible, HtmlConstants.FalseStringValue);
            }

            // For filter alerts the condition set stays visible; only its collapser button is
            // hidden.
            this.conditionSetViewController.collapserButton.Visible = showDetails;
            this.customActionsContainerTemplateViewController.Visible = showDetails;
            this.nameTextBoxViewController.Visible = showDetails;
            this.needConfirmTradingCheckBoxViewController.Visible = showDetails;
            this.repeatActionsParametersController.Visible = showDetails;
            this.expiryAlertParametersController.Visible = showDetails;
        }

        private void UpdateState()
        {
            // Enabling requires at least one action and at least one condition group. For example,
            // 2 actions and 0 groups give false, and so do 0 actions and 1 group.
            bool hasActions = this.AlertData.Actions.Count > 0 && this.conditionSetViewController.groupControllers.Any();
            if (hasActions)
            {
                // When usable, the checkbox shows the stored Enabled flag again. This restores a
                // value that an earlier unusable state had cleared from the display.
                this.enabledCheckboxViewController.Checked = this.AlertData.Enabled;
            }
            else
            {
                // Only the checkbox display is cleared here; AlertData.Enabled is not written in
                // this method.
                this.enabledCheckboxViewController.Checked = false;
            }
            this.enabledCheckboxViewController.Enabled = hasActions;

            // The tooltip depends on the Enabled value just set, so it must be updated after it.
            this.UpdateEnabledCheckboxTooltip();
        }

        /// <summary>
        /// Picks one of four localized tooltips from the alert type and whether the checkbox is
        /// usable. An unusable checkbox asks the user to add actions.
        /// </summary>
        private void UpdateEnabledCheckboxTooltip()
        {
            if (this.settingItemAlertType == SettingItemAlertType.Alert)
            {
                if (this.enabledCheckboxViewController.Enabled)
                {
                    this.enabledCheckboxViewController.Tooltip = loc._(HtmlConstants.EnableAlert, null, HtmlConstants.LocalizationGroup);
                }
                else
                {
                    this.enabledCheckboxViewController.Tooltip = loc._(HtmlConstants.AddActionsToEnableAlert, null, HtmlConstants.LocalizationGroup);
                }
            }
            else
            {
                if (this.enabledCheckboxViewController.Enabled)
                {
                    this.enabledCheckboxViewController.Tooltip = loc._(HtmlConstants.EnableFilterAlert, null, HtmlConstants.LocalizationGroup);
                }
                else
                {
                    this.enabledCheckboxViewController.Tooltip = loc._(HtmlConstants.AddActionsToEnableFilterAlert, null, HtmlConstants.LocalizationGroup);
                }
            }
        }
    }
}

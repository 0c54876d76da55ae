/*
 * Backs the plan template settings screen. Populate copies a plan and its model into bindable
 * properties, and commands raised from the bound view write the name and blocking settings
 * straight back into the plan object. Save checks the plan's current name against the model's set
 * of reserved names, updates that set, and then hands off to the OnSave callback. Cancel and
 * Delete only forward to their callbacks. Assigning Plan subscribes to the plan's SettingsBlocked
 * event, which locks editing, rereads the blocking time and duration, and raises PlanBlocked.
 * Populate must run before any command fires, because the handlers dereference plan and model.
 */
using System;
using System.Collections.Generic;
using System.Windows.Input;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.BusinessLayer.RiskManagement;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace RiskManagementPanel.RiskRuleSettingsScreen
{
    public class RiskRulePlanTemplateSettingsViewModel : BindableEntity
    {
        private RiskRulesPlan plan;
        private RiskRulePlanTemplateSettingsModel model;
        private bool isEditing;
        private string planName;
        /// <summary>
        /// Name the plan had at Populate or at the last successful Save. Save uses it to tell a
        /// rename apart from keeping the current name.
        /// </summary>
        private string originalPlanName;
        private IList<RiskRule> riskRules;
        private RiskRulesPlanBlockSettigsPeriod blockSettingsPeriod;
        private bool isActiveBlockSettingsPeriod;
        private bool canModify;
        private DateTime startBlockingTimeUTC;
        private int blockingDuration;
        private ICommand planNameChangedCommand;
        private ICommand blockSettingsChangedCommand;
        private ICommand blockSettingsPeriodChangedCommand;
        private ICommand saveCommand;
        private ICommand cancelCommand;
        private ICommand deleteCommand;

        public event Action PlanBlocked;

        /// <summary>
        /// Callbacks set by the owner and invoked with no arguments. Each may be null, in which
        /// case its command ends without further effect.
        /// </summary>
        public Action OnSave;
        public Action OnCancel;
        public Action OnDelete;

        [Bindable("Plan")]
        public RiskRulesPlan Plan
        {
            get => plan;
            set
            {
                // The SettingsBlocked handler is attached only when SetValue reports a change, so
                // assigning the same plan again does not subscribe a second time.
                if (!SetValue(ref plan, value))
                    return;
                plan.SettingsBlocked += Plan_SettingsBlocked;
            }
        }
        [Bindable("isEditing")]
        public bool IsEditing
        {
            get => isEditing;
            set => SetValue(ref isEditing, value);
        }
        [Bindable("PlanName")]
        public string PlanName
        {
            get => planName;
            set => SetValue(ref planName, value);
        }
        [Bindable("PlanRiskRules")]
        public IList<RiskRule> RiskRules
        {
            get => riskRules;
            set => SetValue(ref riskRules, value);
        }
        [Bindable("PlanBlockSettingsPeriod")]
        public RiskRulesPlanBlockSettigsPeriod BlockSettingsPeriod
        {
            get => blockSettingsPeriod;
            set => SetValue(ref blockSettingsPeriod, value);
        }
        [Bindable("PlanIsBlockSettings")]
        public bool IsActiveBlockSettingsPeriod
        {
            get => isActiveBlockSettingsPeriod;
            set => SetValue(ref isActiveBlockSettingsPeriod, value);
        }
        [Bindable("PlanCanModify")] 
        public bool CanModify
        {
            get => canModify;
            set => SetValue(ref canModify, value);
        }
        [Bindable("PlanStartBlockingSettings")] 
        public DateTime StartBlockingTimeUTC
        {
            get => startBlockingTimeUTC;
            set => SetValue(ref startBlockingTimeUTC, value);
        }
        [Bindable("PlanSettingsBlockingDuration")] 
        private int BlockingDuration
        {
            get => blockingDuration;
            set => SetValue(ref blockingDuration, value);
        }
        #region Commands
        [Bindable("PlanNameChanged")]
        private ICommand PlanNameChangedCommand
        {
            get => planNameChangedCommand;
            set => SetValue(ref planNameChangedCommand, value);
        }
        [Bindable("BlockSettingsChanged")]
        private ICommand BlockSettingsChangedCommand
        {
            get => blockSettingsChangedCommand;
            set => SetValue(ref blockSettingsChangedCommand, value);
        }
        [Bindable("BlockSettingsPeriodChanged")]
        private ICommand BlockSettingsPeriodChangedCommand
        {
            get => blockSettingsPeriodChangedCommand;
            set => SetValue(ref blockSettingsPeriodChangedCommand, value);
        }
        [Bindable("command")]
        private ICommand SaveCommand
        {
            get => saveCommand;
            set => SetValue(ref saveCommand, value);
        }
        [Bindable("cancelCommand")]
        private ICommand CancelCommand
        {
            get => cancelCommand;
            set => SetValue(ref cancelCommand, value);
        }
        [Bindable("DeleteCommand")]
        private ICommand DeleteCommand
        {
            get => deleteCommand;
            set => SetValue(ref deleteCommand, value);
        }
        #endregion Commands
        /// <summary>
        /// Creates the six commands once; each wraps one of the private handlers below for the view
        /// to invoke.
        /// </summary>
        public RiskRulePlanTemplateSettingsViewModel()
        {
            PlanNameChangedCommand = new BindingCommand(OnPlanNameChanged);
            BlockSettingsChangedCommand = new BindingCommand(OnBlockSettingsChanged);
            BlockSettingsPeriodChangedCommand = new BindingCommand(OnBlockSettingsPeriodChanged);
            SaveCommand = new BindingCommand(Save);
            CancelCommand = new BindingCommand(Cancel);
            DeleteCommand = new BindingCommand(Delete);
        } 

        /// <summary>
        /// Plan is assigned first because the following lines read the plan field it fills. The
        /// name is kept twice: PlanName follows edits, while originalPlanName stays as the
        /// reference for Save's uniqueness check.
        /// </summary>
        public void Populate(RiskRulePlanTemplateSettingsModel model)
        {
            this.model = model;

            Plan = model.Plan;
            PlanName = plan.Name;
            originalPlanName = plan.Name;
            RiskRules = plan.Rules;
            BlockSettingsPeriod = plan.BlockSettigsPeriod;
            IsActiveBlockSettingsPeriod = plan.BlockSettigs;
            CanModify = model.CanModify;
            StartBlockingTimeUTC = model.StartBlockingTimeUTC;
            BlockingDuration = plan.BlockDurationSecond;
        }

        /// <summary>
        /// Writes the new name straight into the plan, so the plan object is already changed before
        /// Save validates it. A parameter that is not a string is ignored.
        /// </summary>
        private void OnPlanNameChanged(object parameter)
        {
            if (!(parameter is string planName))
                return;

            plan.Name = planName;
            PlanName = planName;
        }

        /// <summary>
        /// A parameter that is not a bool is ignored. The value goes to the plan only;
        /// IsActiveBlockSettingsPeriod is not updated here.
        /// </summary>
        private void OnBlockSettingsChanged(object parameter)
        {
            if (!(parameter is bool newValue))
                return;

            plan.BlockSettigs = newValue;
        }

        /// <summary>
        /// Same pattern as above: only a RiskRulesPlanBlockSettigsPeriod parameter is written to
        /// the plan, and the bindable BlockSettingsPeriod is left unchanged.
        /// </summary>
        private void OnBlockSettingsPeriodChanged(object parameter)
        {
            if (!(parameter is RiskRulesPlanBlockSettigsPeriod planBlockSettingsPeriod))
                return;

            plan.BlockSettigsPeriod = planBlockSettingsPeriod;
        }

        #region Private Methods

        /// <summary>
        /// Runs when the plan reports its settings as blocked. Editing is switched off through
        /// CanModify, and the start time and duration are reread from the plan before PlanBlocked
        /// notifies listeners. The DateTime argument itself is not used.
        /// </summary>
        private void Plan_SettingsBlocked(DateTime obj)
        {
            CanModify = false;
            StartBlockingTimeUTC = Plan.StartBlockingTimeUTC;
            BlockingDuration = Plan.BlockDurationSecond;

            PlanBlocked?.Invoke();
        }
        #endregion Private methods

        #region Private methods

        private void Save(object parameter)
        {
            // Plan.Name is checked rather than PlanName, because OnPlanNameChanged keeps the
            // plan's own name current. Null, empty and whitespace-only names are rejected.
            if (string.IsNullOrWhiteSpace(Plan.Name))
            {
                Application.Instance.ShowMessageBox(new MessageBoxParameters {Message = loc._("Plan name cannot be empty"), Buttons = MessageBoxButton.OK});
                return;
            }

            // When editing, the plan's own original name is already in the set, so it does not
            // count as a clash. Otherwise a plan could not be saved under its existing name.
            bool keepsOwnName = IsEditing && Plan.Name == originalPlanName;
            // Example: when editing plan "A" and renaming it to "B" while "B" is reserved, the
            // not-unique message appears. Keeping "A" skips the lookup entirely.
            if (!keepsOwnName && model.ReservedPlansNames.Contains(Plan.Name))
            {
                Application.Instance.ShowMessageBox(new MessageBoxParameters {Message = loc._("Plan name not unique"), Buttons = MessageBoxButton.OK});

                return;
            }

            // On a rename, the old name is released before the new one is claimed, so the set
            // keeps one entry for this plan. Editing "A" into "B" removes "A" and adds "B". For a
            // new plan nothing is removed, and adding a name that is already present leaves the
            // HashSet unchanged.
            if (IsEditing && !keepsOwnName)
                model.ReservedPlansNames.Remove(originalPlanName);
            model.ReservedPlansNames.Add(plan.Name);
            // Moving originalPlanName to the saved name lets a later Save under the same name pass
            // the keepsOwnName check.
            originalPlanName = plan.Name;

            OnSave?.Invoke();
        }

        /// <summary>
        /// Cancel and Delete perform no checks and change no state here.
        /// </summary>
        private void Cancel(object parameter)
        {
            OnCancel?.Invoke();
        }

        private void Delete(object parameter)
        {
            OnDelete?.Invoke();
        }

        #endregion Private methods
    }
}

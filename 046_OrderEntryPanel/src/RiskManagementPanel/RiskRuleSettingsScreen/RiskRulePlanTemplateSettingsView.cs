/*
 * Hosts the settings screen for one risk rule plan template inside an HTML browser control,
 * binding plan values from a data context and pushing user edits back through bound commands.
 * Initialize creates the fixed controls (name box, all-rules checkbox, save/cancel/delete/close
 * buttons) and must run before Populate, which rebuilds the block-period selector and one view
 * controller per risk rule from the bound values. When the plan cannot be modified, a lock overlay
 * is shown with a countdown driven by a one-second thread-pool timer that hides the overlay once
 * the block expires. Dispose stops the timer, detaches handlers and releases the child
 * controllers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RiskManagementPanel.RiskRuleSettingsScreen.ViewControllers;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.BusinessLayer.RiskManagement;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace RiskManagementPanel.RiskRuleSettingsScreen
{
    public class RiskRulePlanTemplateSettingsView : BindableView
    {
        /// <summary>
        /// Container id handed to every rule view controller, so all rule editors render into the
        /// same HTML element.
        /// </summary>
        private const string ITEMS_ID = "items";

        /// <summary>
        /// Drives the unlock countdown; its callback runs on a thread-pool thread, not the UI
        /// thread, and reads the bound blocking start and duration on each tick.
        /// </summary>
        private System.Threading.Timer asyncTimer;
        private const string LOCK_BLOCK_ID = "lockBlock";
        private const string LOCK_BLOCK_TIMER_ID = "lockBlock_timer";
        private const string LOCK_BLOCK_CLOSE_BUTTON_ID = "lockBlockCloseButton";
        /// <summary>
        /// Set in Initialize and cleared in Dispose; code that can run after disposal, such as the
        /// timer callback, reaches it through the null-conditional operator.
        /// </summary>
        private IHTMLNativeControl browser;
        private TextBoxViewController nameTextBox;
        private CheckBoxViewController allRulesCheckBox;
        private SettingsBlockPeriodViewController settingsBlockPeriodViewController;
        private ButtonViewController saveButton;
        private ButtonViewController cancelButton;
        private ButtonViewController deleteButton;
        private ButtonViewController blockCloseButton;

        /// <summary>
        /// Each Bindable string names the context value that BindContext applies to the property
        /// below it.
        /// </summary>
        [Bindable("PlanName")]
        string PlanName { get; set; }

        [Bindable("PlanNameChanged")]
        System.Windows.Input.ICommand planNameChanged { get; set; }
        private Action<object> planNameChangedAction;

        [Bindable("PlanRiskRules")]
        System.Collections.Generic.IList<RiskRule> riskRules { get; set; }

        [Bindable("PlanBlockSettingsPeriod")]
        RiskRulesPlanBlockSettigsPeriod blockSettingsPeriod { get; set; }

        [Bindable("PlanIsBlockSettings")]
        bool isActiveBlockSettingsPeriod { get; set; }

        [Bindable("PlanCanModify")]
        bool canModify { get; set; }

        [Bindable("BlockSettingsChanged")]
        System.Windows.Input.ICommand blockSettingsChanged { get; set; }
        private Action<object> blockSettingsChangedAction;

        [Bindable("BlockSettingsPeriodChanged")]
        System.Windows.Input.ICommand blockSettingsPeriodChanged { get; set; }
        private Action<object> blockSettingsPeriodChangedAction;

        [Bindable("command")]
        System.Windows.Input.ICommand saveCommand { get; set; }
        private Action<object> saveAction;

        [Bindable("cancelCommand")]
        System.Windows.Input.ICommand cancelCommand { get; set; }
        private Action<object> cancelAction;

        /// <summary>
        /// Keyed by rule type, so the bound rule list may hold each RiskRuleType at most once; a
        /// repeat makes Dictionary.Add in Populate throw.
        /// </summary>
        Dictionary<RiskRuleType, RiskRuleViewController> RulesControllers { get; set; }

        /// <summary>
        /// UTC moment the settings lock began; added to blockingDuration (in seconds) to get the
        /// unlock time.
        /// </summary>
        [Bindable("PlanStartBlockingSettings")]
        DateTime startBlockingTimeUTC { get; set; }

        [Bindable("PlanSettingsBlockingDuration")]
        int blockingDuration { get; set; }

        public RiskRulePlanTemplateSettingsView()
        {
            RulesControllers = new Dictionary<RiskRuleType, RiskRuleViewController>();

            // These commands are created from the action fields as they stand at construction;
            // BindContext later applies the bound values to the same properties.
            planNameChanged = new TradingPlatform.BusinessLayer.DataBinding.Commands.BindingCommand(planNameChangedAction, null);
            blockSettingsChanged = new TradingPlatform.BusinessLayer.DataBinding.Commands.BindingCommand(blockSettingsChangedAction, null);
            blockSettingsPeriodChanged = new TradingPlatform.BusinessLayer.DataBinding.Commands.BindingCommand(blockSettingsPeriodChangedAction, null);
            saveCommand = new TradingPlatform.BusinessLayer.DataBinding.Commands.BindingCommand(saveAction, null);
            cancelCommand = new TradingPlatform.BusinessLayer.DataBinding.Commands.BindingCommand(cancelAction, null);
        }

        /// <summary>
        /// Looks up each fixed HTML control by element id, renders it and attaches its handler; the
        /// delete button gets no click handler here because its command comes from binding in
        /// BindContext.
        /// </summary>
        public void Initialize(INativeWindow window)
        {
            browser = window.Browser;

            nameTextBox = new TextBoxViewController(browser, "riskPlanTemplateName", false);
            nameTextBox.Initialize();
            nameTextBox.Populate();
            nameTextBox.ValueChanged += NameTextBox_OnValueChanged;

            allRulesCheckBox = new CheckBoxViewController(browser, "allRulesCheckBox");
            allRulesCheckBox.Initialize();
            allRulesCheckBox.Populate();
            allRulesCheckBox.ValueChanged += AllRules_OnValueChanged;

            saveButton = new ButtonViewController(browser, "save");
            saveButton.Initialize();
            saveButton.Populate();
            saveButton.Click += SaveButton_Click;

            cancelButton = new ButtonViewController(browser, "cancel");
            cancelButton.Initialize();
            cancelButton.Populate();
            cancelButton.Click += CancelButton_Click;

            deleteButton = new ButtonViewController(browser, "delete");
            deleteButton.Initialize();
            deleteButton.Populate();

            blockCloseButton = new ButtonViewController(browser, LOCK_BLOCK_CLOSE_BUTTON_ID);
            blockCloseButton.Initialize();
            blockCloseButton.Populate();
            blockCloseButton.Click += BlockCloseButton_Click;
        }

        /// <summary>
        /// Copies the bound values into the controls and recreates the per-rule editors, so it can
        /// be called again after the context changes; riskRules must not be null.
        /// </summary>
        public void Populate()
        {
            nameTextBox.Text = PlanName;
            // An empty rule list gives All() a true result, so the checkbox shows as checked.
            allRulesCheckBox.Checked = riskRules.All(i => i.IsActive);

            // On a repeat call the previous selector is detached and disposed before being
            // replaced, so old handlers do not fire for the new instance.
            if (settingsBlockPeriodViewController != null)
            {
                settingsBlockPeriodViewController.IsActiveChanged -= BlockSettings_OnActiveChanged;
                settingsBlockPeriodViewController.PeriodChanged -= BlockSettings_OnPeriodChanged;
                settingsBlockPeriodViewController.Dispose();
            }

            settingsBlockPeriodViewController = new SettingsBlockPeriodViewController(browser, "periodSelector", "rule_items");
            // The bound state is set before Initialize and Populate so the selector renders with
            // it, and its handlers are attached only afterwards.
            settingsBlockPeriodViewController.IsActive = isActiveBlockSettingsPeriod;
            settingsBlockPeriodViewController.PeriodValue = blockSettingsPeriod;
            settingsBlockPeriodViewController.Initialize();
            settingsBlockPeriodViewController.Populate();
            settingsBlockPeriodViewController.IsActiveChanged += BlockSettings_OnActiveChanged;
            settingsBlockPeriodViewController.PeriodChanged += BlockSettings_OnPeriodChanged;

            // Existing rule editors are disposed and cleared before the new set is built from
            // riskRules.
            foreach (var riskViewController in RulesControllers)
            {
                UnRegisterController(riskViewController.Value);
            }
            RulesControllers.Clear();

            foreach (var riskRule in riskRules)
            {
                // An unsupported rule type throws NotSupportedException here, which stops Populate
                // before the remaining rules and the lock state are processed.
                var riskRuleViewController = CreateRiskController(riskRule);
                RegisterController(riskRuleViewController);
                RulesControllers.Add(riskRule.Type, riskRuleViewController);
            }
            // Applies the lock overlay last, once every editor exists.
            SetEnableBlock(canModify);
        }

        #region IBindable

        /// <summary>
        /// Pulls each bound value from the context into its property, then binds the delete
        /// button's visibility to "isEditing" and its command to "DeleteCommand"; deleteButton is
        /// created in Initialize.
        /// </summary>
        protected override void BindContext()
        {
            base.BindContext();

            Bind("PlanName").ApplyValue();
            Bind("PlanNameChanged").ApplyValue();
            Bind("PlanRiskRules").ApplyValue();
            Bind("PlanBlockSettingsPeriod").ApplyValue();
            Bind("PlanIsBlockSettings").ApplyValue();
            Bind("PlanCanModify").ApplyValue(); 
            Bind("BlockSettingsChanged").ApplyValue();
            Bind("BlockSettingsPeriodChanged").ApplyValue();
            Bind("PlanStartBlockingSettings").ApplyValue(); 
            Bind("PlanSettingsBlockingDuration").ApplyValue(); 
            Bind("command").ApplyValue();
            Bind("cancelCommand").ApplyValue();

            Bind(deleteButton, "visible", "isEditing").ApplyValue();
            Bind(deleteButton, "command", "DeleteCommand").ApplyValue();
        }

        #endregion

        private void RegisterController(RiskRuleViewController controller)
        {
            controller.Initialize();
            controller.Populate();
        }

        private void UnRegisterController(RiskRuleViewController controller)
        {
            controller.Dispose();
        }

        /// <summary>
        /// Maps each rule type to the editor that renders it; several types share one editor class,
        /// such as every PNL limiter using PNLRiskRuleViewController.
        /// </summary>
        private RiskRuleViewController CreateRiskController(RiskRule riskRule)
        {
            switch (riskRule.Type)
            {
                case RiskRuleType.OrderQuantityLimiter:
                    return new ViewControllers.Orders.OrdersQuantityLimiterRiskRuleViewController(browser, riskRule, ITEMS_ID);
                case RiskRuleType.SymbolOrderQuantityLimiter:
                    return new ViewControllers.Orders.OrdersQuantityLimiterRiskRuleViewController(browser, riskRule, ITEMS_ID);
                case RiskRuleType.PositionQuantityLimiter:
                    return new ViewControllers.Positions.PositionsQuantityLimiterRiskRuleViewController(browser, riskRule, ITEMS_ID);
                case RiskRuleType.SymbolPositionQuantityLimiter:
                    return new ViewControllers.Positions.PositionsQuantityLimiterRiskRuleViewController(browser, riskRule, ITEMS_ID);
                case RiskRuleType.PositionQuantityBySideLimiter:
                    return new ViewControllers.Positions.PositionsQuantityBySideLimiterRiskRuleViewController(browser, riskRule, ITEMS_ID);
                case RiskRuleType.SymbolPositionQuantityBySideLimiter:
                    return new ViewControllers.Positions.PositionsQuantityBySideLimiterRiskRuleViewController(browser, riskRule, ITEMS_ID);
                case RiskRuleType.RealizedPNLLimiter:
                    return new PNLRiskRuleViewController(browser, riskRule, ITEMS_ID, null);
                case RiskRuleType.RealizedDailyPNLLimiter:
                    return new PNLRiskRuleViewController(browser, riskRule, ITEMS_ID, null);
                case RiskRuleType.RealizedWeeklyPNLLimiter:
                    return new PNLRiskRuleViewController(browser, riskRule, ITEMS_ID, null);
                case RiskRuleType.RealizedMonthlyPNLLimiter:
                    return new PNLRiskRuleViewController(browser, riskRule, ITEMS_ID, null);
                case RiskRuleType.UnrealizedPNLLimiter:
                    return new PNLRiskRuleViewController(browser, riskRule, ITEMS_ID, null);
                case RiskRuleType.TotalPNLLimiter:
                    return new PNLRiskRuleViewController(browser, riskRule, ITEMS_ID, null);
                case RiskRuleType.AccountValueLimiter:
                    return new AccountValueRiskRuleViewController(browser, riskRule, ITEMS_ID, null);
                case RiskRuleType.AccountValueOrLimiter:
                    return new AccountValueRiskRuleViewController(browser, riskRule, ITEMS_ID, null);
                case RiskRuleType.AccountValueAndLimiter:
                    return new AccountValueRiskRuleViewController(browser, riskRule, ITEMS_ID, null);
                case RiskRuleType.PositionsHoldingLimiter:
                    return new AccountValueRiskRuleViewController(browser, riskRule, ITEMS_ID, null);
                case RiskRuleType.TradingTimeLimiter:
                    return new TradingTimeRiskRuleViewController(browser, riskRule, ITEMS_ID);
                case RiskRuleType.AutoAction:
                    return new AutoActionRiskRuleViewController(browser, riskRule, ITEMS_ID);
                case RiskRuleType.DataLatencyLimiter:
                    return new DataLatencyRiskRuleViewController(browser, riskRule, ITEMS_ID);
                default:
                    throw new NotSupportedException($"Risk rule {riskRule.Type} is not supported");
            }
        }

        /// <summary>
        /// True hides the lock overlay; false shows it, restarts the countdown timer and writes the
        /// label at once so it does not stay blank until the first tick.
        /// </summary>
        private void SetEnableBlock(bool enable)
        {
            if (enable)
            {
                browser.UpdateHtml(LOCK_BLOCK_ID, HtmlAction.hide, "none");
            }
            else
            {
                browser.UpdateHtml(LOCK_BLOCK_ID, HtmlAction.show, "none");

                StartNewBlockTimer();
                // Example: start 10:00:00 UTC with a 90-second duration gives an unlock time of
                // 10:01:30.
                UpdateBlockTimer(startBlockingTimeUTC.AddSeconds(blockingDuration));
            }
        }

        /// <summary>
        /// Re-evaluates the lock from the current canModify value, for use after the bound lock
        /// state has changed.
        /// </summary>
        public void PlanSettingsBlocked()
        {
            SetEnableBlock(canModify);
        }

        /// <summary>
        /// Any previous timer is disposed first so only one countdown ticks at a time.
        /// </summary>
        private void StartNewBlockTimer()
        {
            StopBlockTimer();

            asyncTimer = new System.Threading.Timer((obj) =>
            {
                // Recomputed on each tick from the bound fields, so a changed start or duration
                // takes effect at the next second.
                var stopBlockingTime = this.startBlockingTimeUTC.AddSeconds(blockingDuration);
                this.UpdateBlockTimer(stopBlockingTime);

                // Once the unlock time is reached the timer stops itself and hides the overlay;
                // canModify is not changed here.
                if (stopBlockingTime <= Core.Instance.TimeUtils.DateTimeUtcNow)
                {
                    this.StopBlockTimer();
                    browser?.UpdateHtml(LOCK_BLOCK_ID, HtmlAction.hide, "none");
                }
            });
            // The single-argument Timer constructor does not start the timer; this makes it first
            // fire after one second and then every second.
            asyncTimer.Change(1000, 1000);
        }

        private void StopBlockTimer()
        {
            if (asyncTimer == null) return;
            asyncTimer.Dispose();
        }

        /// <summary>
        /// Example: unlock at 10:01:30 and now 10:00:45 gives a remaining 45 seconds, shown as
        /// "Unlocks in 00:00:45".
        /// </summary>
        private void UpdateBlockTimer(DateTime targetTime)
        {
            var remaining = targetTime - Core.Instance.TimeUtils.DateTimeUtcNow;
            browser?.UpdateHtml(LOCK_BLOCK_TIMER_ID, HtmlAction.innerHTML, "Unlocks in " + remaining.ToString(@"hh\:mm\:ss"));
        }

        private void NameTextBox_OnValueChanged(ViewController viewController)
        {
            // Sends the current text to the bound name command on each change reported by the text
            // box.
            planNameChanged.Execute(nameTextBox.Text);
        }

        /// <summary>
        /// Applies the checkbox state to each rule editor; individual rules are not read back here,
        /// so the checkbox can differ from the rules until Populate runs again.
        /// </summary>
        private void AllRules_OnValueChanged(ViewController viewController)
        {
            foreach (var controller in RulesControllers.Values)
            {
                controller.SetActive(allRulesCheckBox.Checked);
            }
        }

        private void BlockSettings_OnActiveChanged()
        {
            // Forwards the selector's new active flag, and below its new period, to the matching
            // bound commands.
            blockSettingsChanged.Execute(settingsBlockPeriodViewController.IsActive);
        }

        private void BlockSettings_OnPeriodChanged()
        {
            blockSettingsPeriodChanged.Execute(settingsBlockPeriodViewController.PeriodValue);
        }

        private void SaveButton_Click(object sender, EventArgs e)
        {
            // The command receives a new empty object as its parameter; no view data is passed
            // with save or cancel.
            this.saveCommand.Execute(new object());
        }

        private void CancelButton_Click(object sender, EventArgs e)
        {
            this.cancelCommand.Execute(new object());
        }

        /// <summary>
        /// Closing the lock overlay stops the countdown and then runs the same cancel command as
        /// the cancel button.
        /// </summary>
        private void BlockCloseButton_Click(object sender, EventArgs e)
        {
            this.StopBlockTimer();
            this.cancelCommand.Execute(new object());
        }
        /// <summary>
        /// Stops the timer before clearing browser so a tick that is already running skips its HTML
        /// updates, then disposes the rule editors and detaches the handlers attached in Initialize
        /// and Populate.
        /// </summary>
        public override void Dispose()
        {
            this.StopBlockTimer();
            this.browser = null;

            foreach (var riskViewController in RulesControllers)
            {
                UnRegisterController(riskViewController.Value);
            }

            RulesControllers.Clear();

            nameTextBox.ValueChanged -= NameTextBox_OnValueChanged;
            allRulesCheckBox.ValueChanged -= AllRules_OnValueChanged;
            settingsBlockPeriodViewController.IsActiveChanged -= BlockSettings_OnActiveChanged;
            settingsBlockPeriodViewController.PeriodChanged -= BlockSettings_OnPeriodChanged;

            saveButton.Click -= SaveButton_Click;
            cancelButton.Click -= CancelButton_Click;
            blockCloseButton.Click -= BlockCloseButton_Click;

            deleteButton.Dispose();
            saveButton.Dispose();
            cancelButton.Dispose();
            base.Dispose();
        }
    }
}

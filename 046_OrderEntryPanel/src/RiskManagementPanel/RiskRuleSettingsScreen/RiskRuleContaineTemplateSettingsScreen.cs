/*
 * Runs the dialog that creates or edits a risk rules plan template. GetInfo registers it as a
 * fixed-size singleton panel centered on its parent. Initialize builds the view model and view and
 * wires the Save, Cancel, Delete and PlanBlocked events, so it must run before Populate. Populate
 * reads its arguments from the plugin parameters and chooses edit or add mode by whether the
 * plan's id already exists in the risk manager. The view model's Save, Cancel and Delete events
 * end in RiskManager calls and then close the window.
 */
namespace RiskManagementPanel.RiskRuleSettingsScreen
{
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;

    /// <summary>
    /// This plugin shows basic settings of plan.
    /// </summary>
    public class RiskRuleContaineTemplateSettingsScreen : Plugin
    {
        /// <summary>
        /// Both are created in Initialize and are null before it runs.
        /// </summary>
        private RiskRulePlanTemplateSettingsViewModel viewModel;
        private RiskRulePlanTemplateSettingsView view;

        private System.Action<IList<SettingItem>> callback;
        /// <summary>
        /// Set from the "PARAMETER" argument in Populate, used by the edit and delete paths, and
        /// cleared in Dispose.
        /// </summary>
        private RiskManagement.RiskRulesPlan plan = null;

        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = nameof(RiskRuleContaineTemplateSettingsScreen),
                TemplateName = "layout.html",
                FolderName = nameof(RiskManagementPanel),
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    PluginType = PluginType.Panel,
                    CachingBehavior = CachingBehavior.Singleton,
                    HeaderVisible = true,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.ParentCenter,
                    ResizeMode = NativeResizeMode.NoResize,
                    AllowMaximizeButton = false
                }
            };
        }

        /// <summary>
        /// This height matches the MinHeight set in Initialize, and width resizing is disabled, so
        /// the window stays 580 wide.
        /// </summary>
        public override System.Drawing.Size DefaultSize
        {
            get
            {
                return new Size(580, 500);
            }
        }

        public override void Initialize()
        {
            base.Initialize();

            Window.DisableWidthResizing = true;
            Window.MinHeight = 500;

            this.viewModel = new RiskRulePlanTemplateSettingsViewModel();
            this.view = new RiskRulePlanTemplateSettingsView();
            this.view.Initialize(Window);
            this.view.BindingContext = viewModel;

            // The view model raises these events. PlanBlocked goes straight to the view, while
            // Save, Cancel and Delete are handled here.
            this.viewModel.PlanBlocked += view.PlanSettingsBlocked;
            this.viewModel.OnSave += OnSave;
            this.viewModel.OnCancel += OnCancel;
            this.viewModel.OnDelete += OnDelete;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);
            this.CustomTitle = args?.GetValue<string>("TITLE");
            this.callback = args?.GetValue<System.Action<IList<SettingItem>>>("CALLBACK");
            this.plan = args?.GetValue<RiskManagement.RiskRulesPlan>("PARAMETER");
            // A missing flag counts as false, and a missing time becomes default(DateTime).
            bool editable = args?.GetValue<bool>("PARAMETER2") ?? false;
            System.DateTime bt = args?.GetValue<System.DateTime?>("PARAMETER3") ?? default;

            // Editing mode is on only when an existing plan has the same id. OnSave uses this flag
            // to choose between edit and add.
            this.viewModel.IsEditing = Core.Instance.RiskManager.RiskRulesPlans.Any(cs => cs.Id == this.plan.Id);

            // Every existing plan name is passed as reserved, including the name of the plan being
            // edited.
            List<string> names = Core.Instance.RiskManager.RiskRulesPlans.Select(cs => cs.Name).ToList();

            viewModel.Populate(new RiskRulePlanTemplateSettingsModel(names, bt, !editable)
            {
                Plan = this.plan
            });

            view.Populate();

            // This runs after Populate has set CustomTitle, so the title written into the HTML is
            // the one just passed in.
            Localize();
        }

        public override void Localize()
        {
            base.Localize();
            this.Window.Browser.UpdateHtml("window_title", TradingPlatform.PresentationLayer.Plugins.HtmlAction.InnerHtml, loc._(this.CustomTitle));
        }

        private void OnSave()
        {
            // With no plan in the view model, nothing is saved and the window stays open.
            if (viewModel.Plan == null)
            {
                return;
            }

            // Editing updates the stored entry under the id of the plan passed in; otherwise the
            // view model's plan is added.
            if (viewModel.IsEditing)
            {
                Core.Instance.RiskManager.TryEditRiskRulesPlan(this.plan.Id, this.plan);
            }
            else
            {
                Core.Instance.RiskManager.TryAddRiskRulesPlan(viewModel.Plan);
            }

            this.Window.Close();
        }

        private void OnCancel()
        {
            this.Window.Close();
        }

        private void OnDelete()
        {
            // Deleting is refused while any assignment's ContainerId equals this plan's id. The
            // message only informs the user, and the window stays open.
            if (Core.Instance.RiskManager.RiskRulesAssignments.Any(a => a.ContainerId == this.plan.Id))
            {
                Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters()
                {
                    Message = loc._("Current template is already used in assignment and can not be removed. Modify or remove assignment first"),
                }, parentWindowId: null);
            }
            else
            {
                Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
                {
                    Message = loc._($"Are you sure you want to delete the risk plan template \"{this.plan.Name}\"?"),
                    Buttons = MessageBoxButton.YesNo,
                    Callback = new MessageBoxCallback(result =>
                    {
                        // Only Yes removes the plan and closes the window. No leaves the dialog as
                        // it was.
                        if (result == MessageBoxResult.Yes)
                        {
                            // Dispose sets plan to null, so this check covers a callback that
                            // arrives after the screen is disposed.
                            if (this.plan != null)
                            {
                                Core.Instance.RiskManager.TryRemoveRiskRulesPlan(this.plan.Id);
                            }

                            this.Window.Close();
                        }
                    })
                }, parentWindowId: null);
            }
        }

        /// <summary>
        /// Clears the plan, detaches the PlanBlocked and Save handlers from the view model, and
        /// disposes the view.
        /// </summary>
        public override void Dispose()
        {
            base.Dispose();
            this.plan = null!;

            this.viewModel.PlanBlocked -= view.PlanSettingsBlocked;
            this.viewModel.OnSave -= OnSave;

            this.view.Dispose();
        }
    }
}

/*
 * Hosts a window plugin for editing one assignment. Initialize builds the view model with the save
 * and cancel handlers and binds a view to the window's browser, and Populate then fills both from
 * keyed plugin parameters. On save the view model builds an Assignment, which goes to the caller's
 * callback before the window closes. Initialize must run before Populate, Localize and Dispose,
 * because all three use the view and view model it creates.
 */
using System;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Abstractions.Misc;
using TradingPlatform.PresentationLayer.Plugins;

namespace CustomSessionsManagerScreen.CustomSessionsAssignmentScreen
{
    public class AssignmentScreen : Plugin
    {
        public static PluginInfo GetInfo() => new()
        {
            Name = "AssignmentScreen",
            TemplateName = "layoutTemplateAssign.html",
            FolderName = "CustomSessionsManagerScreen",
            WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
            {
                CachingBehavior = CachingBehavior.AlwaysCache,
                PluginType = PluginType.Window,
                HeaderVisible = true,
                WindowDefaultPositionType = NativeWindowDefaultPositionType.SelectableByUser
            }
        };

        public override Size DefaultSize => new Size(251, 384);

        CustomSessionsAssignmentViewModel viewModel;
        AssignmentView view;
        Action<Assignment> callback;

        public override void Initialize()
        {
            base.Initialize();
            viewModel = new CustomSessionsAssignmentViewModel(OnSave, OnCancel);
            view = new AssignmentView(Window.Browser)
            {
                BindingContext = viewModel
            };
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // Every parameter is optional: with null args each value is null, so the view model is
            // populated with a null assignment and null containers.
            CustomTitle = args?.GetValue<string>("TITLE");
            callback = args?.GetValue<Action<Assignment>>("CALLBACK");

            var assignment = args?.GetValue<Assignment>("PARAMETER");
            // The containers and existing assignments arrive as factories and are read once, when
            // the window is populated.
            var containers = args?.GetValue<Func<IContainer[]>>("PARAMETER2")?.Invoke();
            var assignments = args?.GetValue<Func<Assignment[]>>("PARAMETER3")?.Invoke();
            var defaultTemplates = args?.GetValue<string>("PARAMETER4");
            bool[] visibilityItems = args?.GetValue<bool[]>("PARAMETERS_LIST");

            viewModel.Populate(assignment, containers);
            // Editing means the incoming assignment's UniqueId matches one already in the list; a
            // null list gives false.
            viewModel.IsEditing = assignments?.Any(a => a.UniqueId == assignment?.UniqueId) == true;

            view.TemplatesLabel = defaultTemplates;
            view.Localize();
            // Only a three-item flag array is applied; any other length or a missing array shows
            // all three items.
            if (visibilityItems?.Length == 3)
            {
                view.UpdateVisibilityItems(visibilityItems[0], visibilityItems[1], visibilityItems[2]);
            }
            else
            {
                view.UpdateVisibilityItems(true, true, true);
            }
        }

        public override void Localize()
        {
            view.Localize();
            base.Localize();
        }

        public override void Dispose()
        {
            view.Dispose();
            base.Dispose();
        }

        void OnSave(object obj)
        {
            try
            {
                var assignment = viewModel.CreateModel();
                // The callback runs before the window closes, so if CreateModel throws, neither
                // happens, an error is shown and the user can correct the input.
                callback?.Invoke(assignment);
                Window.Close();
            }
            catch (Exception e)
            {
                Application.Instance.Notifications.ShowError(e.GetFullMessageRecursive());
            }
        }

        void OnCancel(object obj) => Window.Close();
    }
}

/*
 * A plugin window for creating or editing a sessions template container. Initialize builds the
 * view model with delete, save and cancel handlers and binds a view to it, so it must run before
 * Populate, Localize and Dispose, which use those fields. Populate reads the title, a callback and
 * the container from the arguments. It marks the screen as editing when Core already stores a
 * container with the same Id. Save hands the built container to the callback and leaves storing it
 * to the caller, while delete removes the stored container from Core directly.
 */
using System;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace CustomSessionsManagerScreen.CustomSessionsContainerScreen
{
    /// <summary>Provides plugin for creating and editing a template.</summary>
    public class CustomSessionsContainerScreen : Plugin
    {
        private CustomSessionsContainerViewModel viewModel;
        private CustomSessionsContainerView view;
        private Action<CustomSessionsContainer> callback;
        private CustomSessionsContainer originContainer;

        /// <summary>Gets plugin info.</summary>
        /// <returns>The <see cref="PluginInfo"/> instance.</returns>
        public static PluginInfo GetInfo()
        {
            return new PluginInfo()
            {
                Name = "CustomSessionsContainerScreen",
                TemplateName = "layoutCreateTemplate.html",
                FolderName = "CustomSessionsManagerScreen",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.KeepAlive,
                    PluginType = PluginType.Screen,
                    HeaderVisible = true,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterCurrentScreen,
                }
            };
        }

        /// <inheritdoc/>
        public override Size DefaultSize => new(488, 800);

        /// <inheritdoc/>
        public override void Initialize()
        {
            base.Initialize();

            viewModel = new CustomSessionsContainerViewModel(OnDelete, OnSave, OnCancel);

            view = new CustomSessionsContainerView(Window.Browser)
            {
                BindingContext = viewModel,
            };
        }

        /// <inheritdoc/>
        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            CustomTitle = args?.GetValue<string>("TITLE");
            // The callback may be absent; OnSave invokes it with ?. so saving then only closes the
            // window.
            callback = args?.GetValue<Action<CustomSessionsContainer>>("CALLBACK");
            originContainer = args?.GetValue<CustomSessionsContainer>("PARAMETER");

            // originContainer is dereferenced here, so a missing PARAMETER or null args throws.
            // IsEditing is false for a container whose Id is not yet stored.
            viewModel.IsEditing = Core.Instance.CustomSessions.Any(cs => cs.Id == originContainer.Id);
            viewModel.Populate(originContainer);
        }

        /// <inheritdoc/>
        public override void Localize()
        {
            view.Localize();
            base.Localize();
        }

        /// <inheritdoc/>
        public override void Dispose()
        {
            view.Dispose();
            base.Dispose();
        }

        private void OnDelete(object obj)
        {
            // A container without an Id has nothing stored to delete, so no confirmation is shown.
            if (string.IsNullOrEmpty(originContainer?.Id))
            {
                return;
            }

            Application.Instance.Notifications.ShowConfirmation("Are you sure you want to delete this sessions template?", result =>
            {
                if (result != MessageBoxResult.Yes)
                {
                    return;
                }

                // Runs only after the user answers Yes.
                Core.Instance.CustomSessions.Delete(originContainer.Id);
                Window.Close();
            });
        }

        private void OnSave(object obj)
        {
            // Saving asks for no confirmation, unlike delete and cancel.
            var container = viewModel.CreateModel();
            callback?.Invoke(container);
            Window.Close();
        }

        private void OnCancel(object obj)
        {
            // Only a Yes answer closes the window; any other answer keeps it open with the edits
            // intact.
            Application.Instance.Notifications.ShowConfirmation("All your changes will be lost. Are you sure you want to continue cancelling?", result =>
            {
                if (result != MessageBoxResult.Yes)
                {
                    return;
                }

                Window.Close();
            });
        }
    }
}

namespace WorkspaceManagerPlugin.ViewControllers
{
    using System;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

    /// <summary>
    /// Represents the <see cref="TemplateViewController"/> for a one workspace.
    /// </summary>
    public class WorkspaceViewController : TemplateViewController
    {
        /// <summary>
        /// The <see cref="WorkspaceManagerItem"/>.
        /// </summary>
        private readonly WorkspaceManagerItem workspaceManagerItem;

        /// <summary>
        /// The delete element controller.
        /// </summary>
        private ButtonViewController deleteController;

        /// <summary>
        /// The workspace controller.
        /// </summary>
        private RadioButtonViewController radioController;

        /// <summary>
        /// Emits when a workspace is selected.
        /// </summary>
        public event Action<WorkspaceManagerItem> WorkspaceSelected;

        /// <summary>
        /// Emits when a workspace is requested to remove.
        /// </summary>
        public event Action<WorkspaceManagerItem> WorkspaceRemoveRequested;

        /// <summary>
        /// Initializes a new instance of the <see cref="WorkspaceViewController"/> class.
        /// </summary>
        /// <param name="bindedObject">The binded object.</param>
        /// <param name="templateName">The template name.</param>
        /// <param name="workspaceManagerItem">The workspace manager item.</param>
        public WorkspaceViewController(IHtmlBindable bindedObject, string templateName, WorkspaceManagerItem workspaceManagerItem)
            : base(bindedObject, templateName, null)
        {
            this.workspaceManagerItem = workspaceManagerItem;
        }

        /// <summary>
        /// Starts custom initialization.
        /// </summary>
        protected override void OnInitialize()
        {
            // The base initialization runs first so that BindedObject and ElementId are ready
            // before the child controllers are built from them.
            base.OnInitialize();

            // The radio controller owns the element id itself, while the delete button uses the
            // same id with a ":remove" suffix, so both must follow the base initialization.
            this.InitializeRadioController();
            this.InitializeDeleteController();
        }

        /// <summary>
        /// Starts subscribing to all registered events.
        /// </summary>
        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();

            // A click anywhere on the workspace element raises WorkspaceSelected; the handler
            // ignores the element id and the arguments.
            this.BindedObject.AddEventHandler(this.ElementId, "onclick", this.OnWorkspaceClick, true, "value");
        }

        /// <summary>
        /// Fires when workspace was selected.
        /// </summary>
        /// <param name="elementId">The element id.</param>
        /// <param name="args">The arguments.</param>
        private void OnWorkspaceClick(string elementId, object args)
        {
            // This raises with the item given at construction, so listeners get the same
            // WorkspaceManagerItem every time and nothing is raised if no one subscribed.
            this.WorkspaceSelected?.Invoke(this.workspaceManagerItem);
        }

        /// <summary>
        /// Starts unsubscribing from all registered events.
        /// </summary>
        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();

            // This must remove the same handler that SubscribeEvents added, or clicks would keep
            // raising WorkspaceSelected after teardown.
            this.BindedObject.RemoveEventHandler(this.ElementId, "onclick", this.OnWorkspaceClick);
        }

        /// <summary>
        /// Initializes a delete controller.
        /// </summary>
        private void InitializeDeleteController()
        {
            this.deleteController = new ButtonViewController(this.BindedObject, this.ElementId + ":remove");
            this.deleteController.Initialize();
            this.deleteController.Populate();
            // The Click handler is added after Initialize and Populate, so setting up the button
            // cannot raise a removal request.
            this.deleteController.Click += this.DeleteController_Click;
            this.deleteController.Tooltip = "Delete";
        }

        /// <summary>
        /// Fires when delete button clicked.
        /// </summary>
        /// <param name="sender">The sender object.</param>
        /// <param name="e">The event arguments.</param>
        private void DeleteController_Click(object sender, EventArgs e)
        {
            this.WorkspaceRemoveRequested?.Invoke(this.workspaceManagerItem);
        }

        /// <summary>
        /// Initializes a radio controller.
        /// </summary>
        private void InitializeRadioController()
        {
            this.radioController = new RadioButtonViewController(this.BindedObject, this.ElementId);
            this.radioController.Initialize();
            this.radioController.Populate();

            // Label and checked state are read once here; later changes to the item's Text or
            // IsActive are not reflected by this controller.
            this.radioController.Label = this.workspaceManagerItem.Text;
            this.radioController.Checked = this.workspaceManagerItem.IsActive;
        }

    }
}

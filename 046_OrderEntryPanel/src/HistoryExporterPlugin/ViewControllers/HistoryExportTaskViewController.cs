/*
 * Shows one history import task as a row built from the "exportTask" HTML template, with a
 * description label, a status label, a status icon and five buttons. Each part's element id is
 * this row's ElementId plus a suffix. The child controllers are created in the constructor, and
 * OnInitialize and OnPopulate pass each lifecycle step on to them. SubscribeEvents and
 * UnsubscribeEvents attach and detach the button clicks and the task's state and progress events.
 * A state change sets the status text and the button states, and toggles a "none" class on the
 * icon; a progress update adds the progress text to the status while the task runs. Removing the
 * task asks for confirmation, deletes the row's HTML and raises OnRemove.
 */
namespace HistoryExporterPlugin.ViewControllers
{
    using System;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

    internal sealed class HistoryExportTaskViewController : TemplateViewController
    {
        private const string TEMPLATE_NAME = "exportTask";

        private readonly LabelViewController descriptionLabel;
        private readonly LabelViewController statusLabel;

        private readonly ButtonViewController settingsButton;
        private readonly ButtonViewController folderButton;
        private readonly ButtonViewController playButton;
        private readonly ButtonViewController pauseButton;
        private readonly ButtonViewController removeButton;

        private readonly string iconElementId;

        /// <summary>
        /// Public, so code that holds this controller can reach the task it displays; the
        /// controller listens to this task's TaskStateChanged and ProgressChanged events.
        /// </summary>
        public readonly ImportHistoryTask exportTask;

        /// <summary>
        /// Raised only after the user confirms the removal and the row's HTML has been removed; the
        /// argument is this controller.
        /// </summary>
        public event Action<HistoryExportTaskViewController> OnRemove;

        public HistoryExportTaskViewController(IHtmlBindable bindedObject, ImportHistoryTask exportTask, string parentId = null)
            : base(bindedObject, TEMPLATE_NAME, parentId)
        {
            this.exportTask = exportTask;

            // Child ids take the form "<ElementId>:<suffix>", so an ElementId of "task1" gives
            // "task1:aggregationName"; each suffix has to match an element in the "exportTask"
            // template.
            descriptionLabel = new LabelViewController(BindedObject, ElementId + ":aggregationName");
            statusLabel = new LabelViewController(BindedObject, ElementId + ":statusText");

            settingsButton = new ButtonViewController(BindedObject, ElementId + ":settings");
            folderButton = new ButtonViewController(BindedObject, ElementId + ":folder");
            playButton = new ButtonViewController(BindedObject, ElementId + ":play");
            pauseButton = new ButtonViewController(BindedObject, ElementId + ":pause");
            removeButton = new ButtonViewController(BindedObject, ElementId + ":trash");

            // The status icon has no controller of its own; ExportTask_TaskStateChanged changes it
            // directly through UpdateHtml with this id.
            iconElementId = ElementId + ":statusIcon";
        }

        protected override void OnInitialize ()
        {
            base.OnInitialize();

            descriptionLabel.Initialize();
            statusLabel.Initialize();

            settingsButton.Initialize();
            settingsButton.Visible = false;

            folderButton.Initialize();
            folderButton.Visible = false;

            playButton.Initialize();
            pauseButton.Initialize();
            removeButton.Initialize();
        }

        protected override void OnPopulate ()
        {
            base.OnPopulate();

            descriptionLabel.Populate();
            descriptionLabel.Text = exportTask.Description;

            statusLabel.Populate();

            settingsButton.Populate();
            folderButton.Populate();
            playButton.Populate();
            pauseButton.Populate();
            removeButton.Populate();

            // Applies the task's current state once, so the status text, buttons and icon match
            // the task without waiting for the next TaskStateChanged event.
            ExportTask_TaskStateChanged(exportTask.TaskState);
        }

        protected override void SubscribeEvents ()
        {
            base.SubscribeEvents();

            settingsButton.Click += SettingsButton_Click;
            folderButton.Click += FolderButton_Click;
            playButton.Click += PlayButton_Click;
            pauseButton.Click += PauseButton_Click;
            removeButton.Click += RemoveButton_Click;

            exportTask.TaskStateChanged += ExportTask_TaskStateChanged;
            exportTask.ProgressChanged += ExportTask_ProgressChanged;
        }

        /// <summary>
        /// Detaches in the reverse order of SubscribeEvents: task events first, then button clicks,
        /// then the base class.
        /// </summary>
        protected override void UnsubscribeEvents ()
        {
            exportTask.TaskStateChanged -= ExportTask_TaskStateChanged;
            exportTask.ProgressChanged -= ExportTask_ProgressChanged;

            settingsButton.Click -= SettingsButton_Click;
            folderButton.Click -= FolderButton_Click;
            playButton.Click -= PlayButton_Click;
            pauseButton.Click -= PauseButton_Click;
            removeButton.Click -= RemoveButton_Click;

            base.UnsubscribeEvents();
        }

        public override void Dispose ()
        {
            descriptionLabel.Dispose();

            settingsButton.Dispose();
            folderButton.Dispose();
            removeButton.Dispose();

            base.Dispose();
        }
        public override void Localize ()
        {
            base.Localize();

            // Tooltips are translated with the @_() extension; they are set here so they follow
            // each Localize call.
            settingsButton.Tooltip = "Open task settings".@_();
            folderButton.Tooltip = "Open folder".@_();

            playButton.Tooltip = "Start".@_();
            pauseButton.Tooltip = "Pause".@_();

            removeButton.Tooltip = "Remove task".@_();

        }
        private void SettingsButton_Click (object sender, EventArgs e)
        {
            
        }
        private void FolderButton_Click (object sender, EventArgs e)
        {
        }
        private void PauseButton_Click (object sender, EventArgs e)
        {
            
        }
        private void PlayButton_Click (object sender, EventArgs e)
        {
            // The visibility of play and pause changes only in ExportTask_TaskStateChanged, not in
            // this handler.
            exportTask.Start();
        }

        private void RemoveButton_Click (object sender, EventArgs e)
        {
            // ElementId is passed as the second argument of the message box. The callback gets the
            // user's choice, and any result other than Yes leaves the row untouched.
            Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters()
            {
                Buttons = MessageBoxButton.YesNo,
                Message = "Are you sure you want to delete this task?".@_(),
                Callback = delegate (MessageBoxResult result)
                {
                    if (result != MessageBoxResult.Yes)
                        return;
                    // The row is removed from the HTML before the owner is told through OnRemove.
                    BindedObject.UpdateHtml(ElementId, HtmlAction.Remove, string.Empty);
                    OnRemove(this);
                },
            }, ElementId);
        }

        /// <summary>
        /// The status shows the translated state description, or an empty string if there is none.
        /// Only while the state is Running is ": &lt;progress&gt;" added: a description D with
        /// progress text "45%" gives "D: 45%".
        /// </summary>
        private void ExportTask_ProgressChanged (string obj)
        {
            var stateText = exportTask.TaskState.GetDescription().@_() ?? "";
            if(exportTask.TaskState == HistoryTaskStateEnum.Running)
                stateText += $": {obj}";

            statusLabel.Text = stateText;
        }
        private void ExportTask_TaskStateChanged (HistoryTaskStateEnum obj)
        {
            statusLabel.Text = obj.GetDescription();

            switch (obj)
            {
                // Ready is the only state that enables settings and shows play. Running and
                // IsFinished hide both play and pause. The icon's "none" class is removed only for
                // Running and added back for Ready and IsFinished.
                case HistoryTaskStateEnum.Ready:
                    settingsButton.Enabled = true;
                    playButton.Visible = true;
                    pauseButton.Visible = false;
                    BindedObject.UpdateHtml(iconElementId, HtmlAction.AddClass, "none");
                    break;
                case HistoryTaskStateEnum.Running:
                    settingsButton.Enabled = false;
                    playButton.Visible = false;
                    pauseButton.Visible = false;
                    BindedObject.UpdateHtml(iconElementId, HtmlAction.RemoveClass, "none");
                    break;
                case HistoryTaskStateEnum.IsFinished:
                    settingsButton.Enabled = false;
                    playButton.Visible = false;
                    pauseButton.Visible = false;
                    BindedObject.UpdateHtml(iconElementId, HtmlAction.AddClass, "none");
                    break;
            }
        }
    }
}

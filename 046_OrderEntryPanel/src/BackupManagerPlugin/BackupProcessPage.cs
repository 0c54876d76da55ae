/*
 * Shows the progress of a backup and issues the actual backup command once the listed steps
 * finish. LoadPage builds a hidden finish button and result label, resets and starts the
 * ProcessEmulator created in the constructor, and hides the Back button. The emulator's completion
 * or error event then reveals the label and the button. FilePath and
 * IsBackupHistoricalSymbolsCache are read only at completion, when they are passed to
 * ApplicationCommandBackupSettings. After completion the finish button moves forward at once;
 * before completion it moves forward only after a Yes in a confirmation box.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using System;
using System.Collections.Generic;

namespace BackupManagerPlugin
{
    class BackupProcessPage : AbstractPage
    {
        private const string ID_SUCCESS_TEXT = "successText";
        private const string ID_FINISH_BUTTON = "finish";
        private const string ID_GENSETTINGS = "copyGenSettings";
        private const string ID_PANELSETTINGS = "copyPanelsSettings";
        private const string ID_WORKSPACES = "copyWorkspaces";
        private const string ID_CONNECTIONS = "collectConnections";
        private const string ID_BACKUPFILE = "creatingBackupFile";
        protected LabelViewController SuccesTextLabel;
        protected ProcessEmulator BackupProcessEmulator;

        private ButtonViewController finishButton;

        /// <summary>
        /// Builds a fresh list on every read; the constructor reads it once to give the emulator
        /// its five steps in display order.
        /// </summary>
        protected virtual List<ProcessItem> Items => new List<ProcessItem>
        {
            new ProcessItem{ID = ID_GENSETTINGS, Text = loc.key("Copying general settings") },
            new ProcessItem{ID = ID_PANELSETTINGS, Text = loc.key("Copying panels settings") },
            new ProcessItem{ID = ID_WORKSPACES, Text = loc.key("Copying workspaces") },
            new ProcessItem{ID = ID_CONNECTIONS, Text = loc.key("Collecting connections data") },
            new ProcessItem{ID = ID_BACKUPFILE, Text = loc.key("Creating backup file") },
        };
        protected override string Template { get => "BackupProcessPage"; }

        public string FilePath { get; set; }
        public bool IsBackupHistoricalSymbolsCache { get; set; }

        public BackupProcessPage(IHtmlBindable bindedObject, string ParentID) : base(bindedObject, ParentID)
        {
            // The emulator handlers are subscribed once in the constructor, while the controls are
            // recreated on each LoadPage.
            BackupProcessEmulator = new ProcessEmulator(Template, this.bindedObject, Items);

            BackupProcessEmulator.OnCompleted += BackupProcessEmulator_OnCompleted;
            BackupProcessEmulator.OnError += BackupProcessEmulator_OnError;
        }

        public override void LoadPage()
        {
            base.LoadPage();

            finishButton = new ButtonViewController(bindedObject, ID_FINISH_BUTTON);
            finishButton.Initialize();
            finishButton.Populate();
            finishButton.Click += FinishButton_Click;
            finishButton.Visible = false;

            SuccesTextLabel = new LabelViewController(bindedObject, Template + ':' + ID_SUCCESS_TEXT);
            SuccesTextLabel.Initialize();
            SuccesTextLabel.Populate();
            SuccesTextLabel.Visible = false;

            // Resetting before the start lets a page reloaded through back navigation run its
            // steps again from the beginning.
            BackupProcessEmulator.Reset();
            BackupProcessEmulator.StartEmultaion();

            BackButton.Visible = false;

            Localize();
        }

        public override void UnloadPage()
        {
            DisposeInnerResources();

            base.UnloadPage();
        }

        public override void Dispose()
        {
            DisposeInnerResources();

            base.Dispose();
        }

        public override void Localize()
        {
            Title = loc._("Backup my settings");
            Description = loc._("Backup feature creates a file, containing all your general settings(including settings per each panel type), connection credentials, and workspaces");
            SubDescription = loc._("Please wait for backup process being finished");

            if (BackButton != null)
            {
                BackButton.Text = loc._("Back");
            }

            if (finishButton != null)
            {
                finishButton.Text = loc._("Cancel");
            }
        }

        /// <summary>
        /// Only an unfinished run is aborted; after completion the backup command has already been
        /// sent from OnEmulationComplete.
        /// </summary>
        protected override void RequestNextPage()
        {
            if (!BackupProcessEmulator.IsCompleted)
            {
                BackupProcessEmulator.Abort();
            }

            base.RequestNextPage();
        }

        /// <summary>
        /// The button is hidden while the run is in progress, so it can only be clicked after
        /// completion or after an error. Example: after an error the button still shows the Cancel
        /// text set in Localize, so clicking it opens the Yes/No box, and Yes calls
        /// RequestNextPage, which aborts the uncompleted emulator.
        /// </summary>
        protected void FinishButton_Click(object sender, EventArgs e)
        {
            if (BackupProcessEmulator.IsCompleted)
            {
                RequestNextPage();

                return;
            }

            MessageBoxParameters parameters = new MessageBoxParameters
            {
                Message = loc._("Are you sure want to cancel?"),
                Buttons = MessageBoxButton.No | MessageBoxButton.Yes,
                Callback = arg =>
                {
                    if (arg == MessageBoxResult.Yes)
                    {
                        RequestNextPage();
                    }
                },
            };

            Application.Instance.Notifications.ShowMessageBox(parameters);
        }

        /// <summary>
        /// The backup command is sent only here, after the emulator reports completion; an override
        /// that skips the base call also skips the command.
        /// </summary>
        protected virtual void OnEmulationComplete()
        {
            SuccesTextLabel.Text = loc._("Settings backup was successful");
            finishButton.Text = loc._(ID_FINISH_BUTTON);

            SuccesTextLabel.Visible = true;
            finishButton.Visible = true;

            Application.Instance.SendCommand(new ApplicationCommandBackupSettings(FilePath, IsBackupHistoricalSymbolsCache));
        }

        private void BackupProcessEmulator_OnError(object sender, EventArgs e)
        {
            // The error class marks the same label used for success. The finish button keeps its
            // Cancel text, so the user leaves through the confirmation path.
            SuccesTextLabel.AddClass("error");
            SuccesTextLabel.Text = loc._("Backup process is not finished");
            SuccesTextLabel.Visible = true;
            finishButton.Visible = true;
        }

        /// <summary>
        /// Nulling the references makes a second call from UnloadPage or Dispose do nothing, and
        /// lets Localize skip the controls while the page is unloaded.
        /// </summary>
        private void DisposeInnerResources()
        {
            if (finishButton != null)
            {
                finishButton.Click -= FinishButton_Click;
                finishButton.Dispose();
                finishButton = null;
            }

            SuccesTextLabel?.Dispose();
            SuccesTextLabel = null;
        }

        private void BackupProcessEmulator_OnCompleted(object sender, EventArgs e)
        {
            OnEmulationComplete();
        }
    }
}

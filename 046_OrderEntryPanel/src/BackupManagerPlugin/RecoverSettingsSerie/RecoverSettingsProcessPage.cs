/*
 * Runs the recovery progress page. LoadPage first checks that the chosen backup opens as a zip
 * holding settings or workspace entries; if it does not, LoadPage sets the emulator's ErrorId so
 * the run stops with an error at the "Processing backup file" step. After a successful run the
 * page shows a success label and a "Finish and restart" button and sends
 * ApplicationCommandRecoverSettings with the archive path. A failed run shows an error label
 * instead. After success, a next request closes the control center without confirmation and with
 * RestartAfterClose set; otherwise the base navigation applies.
 */
using System;
using System.Collections.Generic;
using System.IO.Compression;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace BackupManagerPlugin.RecoverSettingsSerie
{
    internal sealed class RecoverSettingsProcessPage : BackupProcessPage
    {
        private const string ID_FINISH_BUTTON = "finish";

        private const string ID_GENSETTINGS = "rewritingGeneralSettings";

        private const string ID_PANELSETTINGS = "rewritingpanelSettigns";

        private const string ID_WORKSPACES = "rewritingWorkspaces";

        private const string ID_CONNECTIONS = "rewritingConnections";

        private const string ID_BACKUPFILE = "processingBackupFile";

        private ButtonViewController finishButton;

        public RecoverSettingsProcessPage(IHtmlBindable bindedObject, string ParentID) : base(bindedObject, ParentID)
        {
            // Subscribed once here rather than in LoadPage, so loading the page again does not add
            // a second error handler.
            this.BackupProcessEmulator.OnError += this.BackupProcessEmulator_OnError;
        }

        protected override string Template => "RecoverSettingsProcessPage";

        /// <summary>
        /// A new list is built on each read, and the emulator walks the steps in this order; with
        /// five items each step takes 20 progress increments.
        /// </summary>
        protected override List<ProcessItem> Items =>
            new List<ProcessItem>()
            {
                new ProcessItem(){ ID = ID_BACKUPFILE, Text = loc.key("Processing backup file")},
                new ProcessItem(){ ID = ID_GENSETTINGS,Text = loc.key("Rewriting general settings")},
                new ProcessItem(){ ID = ID_PANELSETTINGS,Text = loc.key("Rewriting panels settings") },
                new ProcessItem(){ ID = ID_WORKSPACES,Text = loc.key("Rewriting workspaces") },
                new ProcessItem(){ ID = ID_CONNECTIONS,Text = loc.key("Rewriting connections") },
            };

        public override void LoadPage()
        {
            // The check needs FilePath, which the series sets before calling LoadPage.
            var archiveIsValid = this.CheckIsArchiveValid();
            base.LoadPage();
            if (!archiveIsValid)
            {
                // Makes the emulator raise OnError after the first step, so the run never
                // completes.
                this.BackupProcessEmulator.ErrorId = ID_BACKUPFILE;
            }
            this.finishButton = new ButtonViewController(bindedObject, Template + ":" + ID_FINISH_BUTTON);
            this.finishButton.Initialize();
            this.finishButton.Populate();
            this.finishButton.Click += this.FinishButton_Click;
            // The finish and back buttons start hidden, and the outcome handlers below reveal only
            // the finish button.
            this.finishButton.Visible = false;
            this.BackButton.Visible = false;

            Localize();
        }

        public override void UnloadPage()
        {
            this.DisposeResources();
            base.UnloadPage();
        }

        public override void Dispose()
        {
            this.DisposeResources();
            base.Dispose();
        }

        /// <summary>
        /// The recover command is sent only here, after the emulated run has completed, with the
        /// archive path that LoadPage checked.
        /// </summary>
        protected override void OnEmulationComplete()
        {
            this.finishButton.Text = loc._("Finish and restart");
            this.SuccesTextLabel.Text = loc._("Settings was successfuly recovered");
            this.finishButton.Visible = true;
            this.SuccesTextLabel.Visible = true;
            Application.Instance.SendCommand(new ApplicationCommandRecoverSettings()
            {
                ArchivePath = this.FilePath
            });
        }

        private void BackupProcessEmulator_OnError(object sender, EventArgs e)
        {
            // The error reuses the success label; the finish button keeps the "Cancel" text set by
            // Localize.
            this.SuccesTextLabel.AddClass("error");
            this.SuccesTextLabel.Text = loc._("Provided backup file is not valid");
            this.SuccesTextLabel.Visible = true;
            this.finishButton.Visible = true;
        }

        protected override void RequestNextPage()
        {
            // IsCompleted is true only after a successful run, so after an error, or before the
            // run ends, the base navigation applies.
            if (this.BackupProcessEmulator.IsCompleted)
            {
                Application.Instance.SendCommand(new ApplicationCommandCloseControlCenter()
                {
                    CloseWithoutConfirmation = true,
                    RestartAfterClose = true
                });
                return;
            }
            base.RequestNextPage();
        }

        private bool CheckIsArchiveValid()
        {
            // Any exception, such as a missing file, a null path or a file that is not a zip, is
            // caught and reported as invalid.
            try
            {
                using (var stream = ZipFile.OpenRead(this.FilePath))
                {
                    // The archive is valid when at least one entry is settings.xml or
                    // synthetics.xml at the root, or has a full name starting with "Workspaces".
                    return stream.Entries.Any(entity
                        => entity.FullName == $"settings.xml"
                        || entity.FullName == $"synthetics.xml"
                        || entity.FullName.StartsWith("Workspaces"));
                }
            } catch(Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// The finish button is disposed and nulled, so Localize skips it once the page is
        /// unloaded.
        /// </summary>
        private void DisposeResources()
        {
            this.finishButton.Click -= this.FinishButton_Click;
            this.finishButton.Dispose();
            this.finishButton = null;
        }

        public override void Localize()
        {
            this.Title = loc._("Recover my settings");
            this.Description = loc._("Settings recover will rewrite all your general settings (including settings per each panel type), connection credentials, and workspaces with the new ones, from the defined backup file");
            this.SubDescription = loc._("Please wait for recovery process being finished");

            if (this.BackButton != null)
            {
                this.BackButton.Text = loc._("Back");
            }
            // The finish button reads Cancel until a successful run gives it a new label.
            if (this.finishButton != null)
            {
                this.finishButton.Text = loc._("Cancel");
            }
        }
    }
}

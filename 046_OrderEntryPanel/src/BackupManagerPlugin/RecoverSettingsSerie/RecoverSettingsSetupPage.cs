/*
 * Builds the first page of a settings-recovery wizard, where the user picks a backup zip from a
 * dropdown of files in the backup settings folder or through a file-open dialog. LoadPage creates
 * and wires the view controllers, fills the dropdown from GetComboItems, and switches to
 * custom-file mode when no zips exist. The two checkbox handlers choose which source is active,
 * and each change of source or selection updates FilePath, whose setter enables the next button
 * only for a non-empty path. DisposeResources detaches the handlers and disposes the controllers,
 * and it runs from both UnloadPage and Dispose.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace BackupManagerPlugin.RecoverSettingsSerie
{
    internal sealed class RecoverSettingsSetupPage : AbstractPage
    {
        /// <summary>
        /// Each ID is joined with Template as "Template:id" to address one element of the page
        /// markup.
        /// </summary>
        private const string ID_COMBOBOX = "combo";
        private const string ID_HOT_INPUT = "hotinput";
        private const string ID_HOT_INPUT_BUTTON = "select";
        private const string ID_FROM_BACKUP = "fromBackup";
        private const string ID_FROM_CUSTOM_FILE = "fromCustomFile";
        private const string ID_NEXT_BUTTON = "next";

        private DropDownViewController comboBox = null;
        private HotInputViewController hotInput = null;
        private ButtonViewController hotInputButton = null;
        private CheckBoxViewController fromBackups = null;
        private CheckBoxViewController fromCustomFile = null;
        private ButtonViewController nextButton = null;

        /// <summary>
        /// This holds a localization key, not translated text, so loc._ can translate it each time
        /// it is shown and follow the current language.
        /// </summary>
        private readonly string defaultTitle = loc.key("Please select file");
        private string filePath = string.Empty;
        protected override string Template => "RecoverSettingsSetupPage";
        /// <summary>
        /// The setter writes to nextButton, so FilePath must not be assigned before LoadPage has
        /// created that controller.
        /// </summary>
        public string FilePath
        {
            get => filePath;
            private set
            {
                filePath = value;
                nextButton.Enabled = !string.IsNullOrEmpty(filePath);
            }
        }

        public RecoverSettingsSetupPage(IHtmlBindable bindedObject, string ParentID) : base(bindedObject, ParentID)
        {

        }

        public override void LoadPage()
        {
            base.LoadPage();
            // The next button is created first because every later FilePath assignment in this
            // method goes through a setter that uses it.
            nextButton = new ButtonViewController(this.bindedObject, $@"{this.Template}:{ID_NEXT_BUTTON}");
            nextButton.Initialize();
            nextButton.Populate();
            nextButton.Click += this.NextButton_Click;

            hotInput = new HotInputViewController(this.bindedObject, $@"{this.Template}:{ID_HOT_INPUT}");
            hotInput.Initialize();
            hotInput.Populate();

            hotInput.Click += HotInput_Click;
            // Title, DefaultTitle and Tooltip all get the same translated placeholder, and
            // Localize later compares Title with DefaultTitle to tell whether a file has been
            // chosen yet.
            hotInput.Title = hotInput.DefaultTitle = hotInput.Tooltip = loc._(defaultTitle);
            // The custom-file input and its button start disabled and are enabled when custom-file
            // mode is chosen.
            hotInput.Enabled = false;

            hotInputButton = new ButtonViewController(this.bindedObject, $@"{this.Template}:{ID_HOT_INPUT_BUTTON}");
            hotInputButton.Initialize();
            hotInputButton.Populate();
            hotInputButton.Click += this.HotInputButton_Click;
            hotInputButton.Enabled = false;

            fromBackups = new CheckBoxViewController(this.bindedObject, $@"{this.Template}:{ID_FROM_BACKUP}");
            fromBackups.Initialize();
            fromBackups.Populate();
            fromBackups.Click += FromBackups_Click;

            fromCustomFile = new CheckBoxViewController(this.bindedObject, $@"{this.Template}:{ID_FROM_CUSTOM_FILE}");
            fromCustomFile.Initialize();
            fromCustomFile.Populate();
            fromCustomFile.Click += FromCustomFile_Click;

            comboBox = new DropDownViewController(this.bindedObject, $@"{this.Template}:{ID_COMBOBOX}");
            comboBox.Initialize();
            comboBox.Populate();
            comboBox.ValueChanged += this.ComboBox_ValueChanged;

            var items = GetComboItems();
            if (items.Any())
            {
                comboBox.Items = items;
                comboBox.Enabled = true;
            }
            else
            {
                // With no zip files, a single placeholder item with a null value is shown, and the
                // page is forced into custom-file mode.
                comboBox.Items = new List<ComboItem>
                {
                    new ComboItem(loc._("No backups found"), null),
                };
                comboBox.Enabled = false;
                fromBackups.Enabled = false;
                fromBackups.IsChecked = false;
                fromCustomFile.IsChecked = true;
                hotInput.Enabled = true;
                nextButton.Enabled = false;
                hotInputButton.Enabled = true;

            }
            // In the empty case this selects the placeholder, its null Value makes FilePath null,
            // and next stays disabled; with files, the first zip's full path becomes FilePath and
            // enables next.
            comboBox.SelectedItem = comboBox.Items.FirstOrDefault();
            FilePath = comboBox.SelectedItem?.Value?.ToString();
            this.Localize();
        }

        private void NextButton_Click(object sender, EventArgs e)
        {
            this.RequestNextPage();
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

        private void HotInputButton_Click(object sender, EventArgs e)
        {
            SelectFile();

        }

        private void HotInput_Click(object sender, EventArgs e)
        {
            SelectFile();
        }

        private void FromBackups_Click(object sender, EventArgs e)
        {
            comboBox.Enabled = true;
            hotInput.Enabled = false;
            hotInputButton.Enabled = false;
            // Switching back to backups restores the path from the current dropdown selection,
            // replacing any custom file path.
            FilePath = comboBox.SelectedItem?.Value.ToString();
        }

        private void FromCustomFile_Click(object sender, EventArgs e)
        {
            comboBox.Enabled = false;
            hotInput.Enabled = true;
            hotInputButton.Enabled = true;
            // The path is read from the input's displayed title, which the SelectFile callback
            // sets to the chosen file.
            FilePath = hotInput.Title;
        }

        private void ComboBox_ValueChanged(ViewController viewController)
        {
            if (comboBox.SelectedItem != null)
            {
                FilePath = comboBox.SelectedItem.Value.ToString();
            }
        }

        /// <summary>
        /// Each zip in the backup folder becomes an item shown by file name and carrying its full
        /// path as the value; a missing folder yields an empty list, which LoadPage treats as no
        /// backups.
        /// </summary>
        private List<ComboItem> GetComboItems()
        {
            List<ComboItem> result = new List<ComboItem>();
            if (Directory.Exists(FilesHelper.PathBackupSettingsFolder))
            {
                var files = Directory.GetFiles(FilesHelper.PathBackupSettingsFolder, "*.zip");
                foreach (var item in files)
                {
                    result.Add(new ComboItem(Path.GetFileName(item), item));
                }
            }
            return result;
        }
        /// <summary>
        /// On cancel the callback receives an empty string and only restores the title to the
        /// current FilePath or the placeholder, leaving FilePath unchanged. A chosen file sets
        /// title, path and tooltip together. The dialog opens in the current file's folder, or in
        /// the backup folder when no path is set.
        /// </summary>
        private void SelectFile()
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenFile
            {
                extensions = new List<string>() { ".zip" },
                Filter = "Zip files(.zip) | *.zip",
                callBack = (string arg) =>
                {
                    if (string.IsNullOrEmpty(arg))
                    {
                        if (string.IsNullOrEmpty(FilePath))
                        {
                            hotInput.Title = loc._(defaultTitle);
                        }
                        else
                        {
                            hotInput.Title = FilePath;
                        }
                        return;
                    }
                    this.hotInput.Title = this.FilePath = this.hotInput.Tooltip = arg;
                },
                InitialDirectory = string.IsNullOrEmpty(FilePath) ? FilesHelper.PathBackupSettingsFolder : Path.GetDirectoryName(FilePath)
            });
        }

        /// <summary>
        /// Each handler is detached before its controller is disposed, and the fields are nulled so
        /// the null checks in Localize skip controllers that no longer exist.
        /// </summary>
        private void DisposeResources()
        {
            this.hotInput.Click -= HotInput_Click;
            this.hotInput.Dispose();
            this.hotInput = null;

            this.hotInputButton.Click -= HotInputButton_Click;
            this.hotInputButton.Dispose();
            this.hotInputButton = null;

            this.fromBackups.Click -= FromBackups_Click;
            this.fromBackups.Dispose();
            this.fromBackups = null;

            this.fromCustomFile.Click -= FromCustomFile_Click;
            this.fromCustomFile.Dispose();
            this.fromCustomFile = null;

            this.comboBox.ValueChanged -= this.ComboBox_ValueChanged;
            this.comboBox.Dispose();
            this.comboBox = null;

            this.nextButton.Click -= this.NextButton_Click;
            this.nextButton.Dispose();
            this.nextButton = null;
        }
        public override void Localize()
        {
            Title = loc._("Recover my settings");
            Description = loc._("Settings recover will rewrite all your general settings (including settings per each panel type), connection credentials, and workspaces with the new ones, from the defined backup file");
            SubDescription = loc._("Please select the backup source to start a recovery");
           
            // The title is retranslated only while it still shows the placeholder, so a chosen
            // file path is never replaced by the prompt.
            if (hotInput != null && hotInput.Title == hotInput.DefaultTitle)
            {
                hotInput.Title = hotInput.DefaultTitle = loc._(defaultTitle);
            }

            if (fromBackups != null) { fromBackups.Text = loc._("From backups folder"); }
            if (fromCustomFile != null) { fromCustomFile.Text = loc._("From custom file"); }
            if (nextButton != null) { nextButton.Text = loc._("start recovery"); }
            if (BackButton != null)
            {
                BackButton.Text = loc._("back");
            }
        }
    }
}
